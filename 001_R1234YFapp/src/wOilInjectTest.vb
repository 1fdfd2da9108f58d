''' <summary>
''' Runs the oil inject test page as a state machine that moves forward one step on each call of
''' wOilInjectTest_Automa, with its state kept in the module field intSts between calls. A caller
''' first passes mode 1 to reset it. Later calls deliver IO messages (mode 4) or the index of a
''' clicked control (mode 3). The first call builds the title and the OK/ESC buttons and starts the
''' OILINJECTTEST procedure. After that, each error or warning code from the procedure shows a
''' message box, and the user's OK or ESC choice is sent back through AD_USER. PROCEDURECOMPLETE
''' from any state sets the test status, shows a final message and, after a click, sets the IO
''' procedure to idle and starts the next page.
''' </summary>
Friend Module wOilInjectTest

#Region " ctls "
    ''' <summary>
    ''' The values index gCtl.Ctl, and last is the number of controls, so loops run from 0 to last -
    ''' 1.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    Private Function CtlSetup() As Integer

        Dim k As Integer, i As Integer
        ' Called with CTL.last - 1, here 2, the index of the last control.
        modAppLayout.app_InitCtls(CTL.last - 1)

        k = CTL.LBLTITLE
        gCtl.Ctl(k).Text = lng_Gets(IDS.Oil_Inject_Test)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last)
        k = CTL.BTNESC
        gCtl.Ctl(k).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        k = CTL.BTNOK
        gCtl.Ctl(k).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Every control is added to the form hidden, between SuspendLayout and
        ' ResumeLayout(False). FASE_START and the button flags decide later which ones show.
        With fMain
            .SuspendLayout()
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            .ResumeLayout(False)
        End With

    End Function

#End Region

    ''' <summary>
    ''' Only init, LAYOUT and WAITFINALE set blnInterno, so they chain into the next state within
    ''' the same call. Every other state waits for a later call to bring a message or click.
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
    ''' Button flags in the upper 16 bits of _ERROR, _WARNING and FASE_START messages.
    ''' </summary>
    Private Enum PHASEMASK
        [CONTINUE] = &H10000
        ESC = &H20000
    End Enum
    ''' <summary>
    ''' Codes in the low 16 bits of _ERROR and _WARNING messages.
    ''' </summary>
    Private Enum PHCODE
        PRESSIONE_TROPPO_ALTA_4_INI_PROVA = 0
        OIL_INJECT_TEST_4_INI_PROVA = 1
        VERIFY_PRESS_SETUP_4_INI_PROVA = 2
        VERIFY_OIL_INJECT_1_IN_VACUUM = 3
        VERIFY_OIL_INJECT_2_IN_VACUUM = 4
        VERIFY_DYE_INJECT_IN_VACUUM = 5
    End Enum
    ''' <summary>
    ''' PROCEDURECOMPLETE codes from ABORT up are aborts, as on the other pages.
    ''' </summary>
    Private Enum PROC
        ABORT = 2
    End Enum
    ''' <summary>
    ''' Kept between calls; done sets it to -1, which no case matches, so later calls pass through
    ''' the loop doing nothing until mode 1 resets it.
    ''' </summary>
    Dim intSts As STS

    Dim str As String
    Dim i As Integer
    Dim sngFilterWeight As Single

    ''' <summary>
    ''' Mode 1 resets to init, mode 2 forces state intParam, mode 3 passes a clicked control index
    ''' in intParam, and mode 4 passes message intParam with value intOption. Any other mode only
    ''' runs the loop for the current state.
    ''' </summary>
    Public Sub wOilInjectTest_Automa(Optional intMode As Int32 = 0, Optional intParam As Int32 = -1, Optional intOption As Int32 = -1)
        ' Starts at -2, which never equals a state, so the first state of every run is logged;
        ' done puts it back to -2.
        Static intLaststs As Int32 = -2
        Dim blnInterno As Boolean
        Dim sel As FSID
        Dim intNextPag As PAG = Nothing
        Dim Item As Integer = -1
        Dim ioMsg As IOMSG = -1
        Dim intValue As Integer = -1
        Dim intOption1 As Integer = -1

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            Item = intParam
        End If
        If intMode = 4 Then
            ioMsg = intParam
            intValue = intOption
        End If

        fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA)

        ' Logs every message except the one-second tick.
        If ioMsg > -1 AndAlso ioMsg <> IOMSG.ORARIO1SEC Then io_DebugString("     !app MSG: " & ioMsg.ToString)
        ' The upper 16 bits carry PHASEMASK button flags and the lower 16 the code; for example
        ' &H20001 gives ESC visible, OK hidden and code 1, OIL_INJECT_TEST_4_INI_PROVA. A nonzero
        ' And result converts to Visible = True.
        If ioMsg = IOMSG._ERROR Or ioMsg = IOMSG._WARNING Or ioMsg = IOMSG.FASE_START Then
            intOption1 = intValue And &HFFFF0000
            intValue = intValue And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intOption1 And PHASEMASK.ESC
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intOption1 And PHASEMASK.CONTINUE
        End If

        If ioMsg = IOMSG.FASE_START Then
            sel = intValue
            app_GetProcPhase_RemoteAssistance(sel)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, , 100)
            io_DebugString("       *app PHA: " & sel.ToString)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            ' For the two known phases every control is hidden again and only the title shown, so
            ' the buttons set from the flags above stay hidden there.
            Select Case sel
                Case FSID.OILINJECTTEST_START
                    app_PageSign("OIT")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    intSts = STS.WAITPHASE
                Case FSID.OILINJECTTEST_CHECK_PRESS
                    app_PageSign("OIT")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Controllo_pressioni)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    intSts = STS.WAITPHASE
                Case Else
                    ' An unknown phase signs the page with its number padded by question marks,
                    ' e.g. phase 7 gives "?7??".
                    str = "?" & CInt(sel).ToString.PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = sel.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        ' The interval is kept in gstrTTime as text and also passed to app_ProgressBar as its last
        ' argument.
        If ioMsg = IOMSG.INTERVALTIME Then
            gstrTTime = intValue
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, , intValue)
        End If
        ' Each one-second tick shows elapsed over total, e.g. "30/120", only while the progress
        ' bar is visible.
        If ioMsg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = intValue & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, intValue, 100)
        End If

        ' Values from PROC.ABORT (2) up count as aborts. gblnAbortProc is set only when the user
        ' has not already aborted, so LAYOUTFINALE can tell SKIPPED from FAILED. The jump to
        ' LAYOUTFINALE happens whatever the current state is.
        If ioMsg = IOMSG.PROCEDURECOMPLETE Then
            If intValue >= PROC.ABORT Then
                gblnAbortProcId = intValue
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' Makes one pass per call and repeats only when a state sets blnInterno. Item is cleared
        ' after the first pass, so a click is used by one state only.
        Do
            blnInterno = False
            Application.DoEvents()
            If intLaststs <> intSts Then
                intLaststs = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                ' This state does not set blnInterno, so the loop exits and RUNPROCEDURE waits for
                ' PROCEDURESTART on a later call.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(modIo.IOPROC.OILINJECTTEST)
                Case STS.RUNPROCEDURE
                    If ioMsg = IOMSG.PROCEDURESTART Then
                        ' Starts the run with zero recovered oil.
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE
                    ' Only code 0 is handled for errors; any other error or warning code leaves
                    ' the state at WAITPHASE with no box shown.
                    If ioMsg = IOMSG._ERROR Then
                        Select Case intValue
                            Case PHCODE.PRESSIONE_TROPPO_ALTA_4_INI_PROVA
                                str = lng_Gets(IDS.Pressione_troppo_alta_for_inject_test) & vbLf
                                str &= lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                        End Select

                    ElseIf ioMsg = IOMSG._WARNING Then
                        Select Case intValue
                            Case PHCODE.OIL_INJECT_TEST_4_INI_PROVA
                                str = lng_Gets(IDS.Oil_Inject_Test) & vbLf
                                str &= lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                            Case PHCODE.VERIFY_PRESS_SETUP_4_INI_PROVA
                                str = lng_Gets(IDS.Oil_Inject_Test) & vbLf & lng_Gets(IDS.Verify_all_inject_gauges_are_at) & " 0 " & app_GetsUdm(DIMENSION.PRESSIONE_ENPOS) & vbLf
                                str &= lng_Gets(IDS.Premere_OK_per_continuare)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                            Case PHCODE.VERIFY_OIL_INJECT_1_IN_VACUUM
                                str = lng_Gets(IDS.Verify_Oil_Inject_1_in_vacuum) & vbLf
                                str &= lng_Gets(IDS.Premere_OK_per_continuare)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                            Case PHCODE.VERIFY_OIL_INJECT_2_IN_VACUUM
                                str = lng_Gets(IDS.Verify_Oil_Inject_2_in_vacuum) & vbLf
                                str &= lng_Gets(IDS.Premere_OK_per_continuare)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                            Case PHCODE.VERIFY_DYE_INJECT_IN_VACUUM
                                str = lng_Gets(IDS.Verify_Dye_Inject_in_vacuum) & vbLf
                                str &= lng_Gets(IDS.Premere_OK_per_continuare)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER
                        End Select
                    End If

                Case STS.EWID_WAITUSER
                    ' A click counts only for an index within the page's controls whose control is
                    ' visible, so hidden buttons are ignored. OK sends 1 to AD_USER and any other
                    ' control sends 2, and then the page waits for the next phase.
                    If Item > -1 And Item < CTL.last Then
                        If gCtl.Ctl(Item).ctl.Visible = True Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If Item = CTL.BTNOK Then
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' Runs once per completion, since it moves on to WAITFINALE straight away and
                ' shows only OK. Status is SKIPPED after a user abort, FAILED after a procedure
                ' abort, and PASSED otherwise.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser = True Or gblnAbortProc = True Then
                        If gblnAbortUser = True Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        str = lng_Gets(IDS.Procedura_completata) & vbLf
                        str &= lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If

                Case STS.WAITFINALE
                    ' Any visible control ends the page; blnInterno makes the done state run in
                    ' this same call.
                    If Item > -1 And Item < CTL.last Then
                        If gCtl.Ctl(Item).ctl.Visible = True Then
                            If gblnMsgBoxView = True Then
                                app_MsgBox(False)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnInterno = True
                            intSts = STS.done
                            ' The page returned here is kept for app_StartPag in done.
                            intNextPag = app_GotoPag(gPagp)
                        End If
                    End If

                Case STS.done
                    If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!")
                    blnInterno = False
                    ' Hides the pressure debug labels that every call refreshes, and closes any
                    ' message box or progress bar left open.
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, , 100)
                    ' The IO procedure is set to idle before the next page starts.
                    io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no state, so the loop exits and later calls do nothing until mode
                    ' 1. Setting intLaststs to -2 makes the next run log its first state.
                    intSts = -1
                    intLaststs = -2
                    app_StartPag(gPag, , intNextPag)
            End Select
            If Not blnInterno Then Exit Do
            Item = -1
        Loop
    End Sub

End Module
