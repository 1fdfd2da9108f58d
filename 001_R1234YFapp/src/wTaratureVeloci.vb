''' <summary>
''' Runs the scale autozero calibration page as a state machine called again for each init, key,
''' state-jump or I/O message event. Init clears the page, and CtlSetup shows a prompt with OK and
''' Esc buttons. After that the fixed TARATUREVELOCI procedure is started with argument 0. Each user
''' answer is sent to the I/O layer as AD_USER 1 or 2, and a PROCEDURECOMPLETE message jumps to the
''' final screen. On success the final screen also stores the R1234YF_gz.ini checksum in ini entry
''' 23.
''' </summary>
Module wTaratureVeloci

    ''' <summary>
    ''' Kept at module level because the final messages reuse the title built by CtlSetup.
    ''' </summary>
    Dim strTitle As String = "(title)"
    Dim strMsgVal As String = "(msgval)"

    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        INPUTZERO
        WAITPHASE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    Dim intSts As STS
    Dim sng As Single
    Dim str As String

    ''' <summary>
    ''' Lays out and shows every CTL entry before last, namely the title, the prompt and the two
    ''' buttons.
    ''' </summary>
    Private Function CtlSetup() As Integer
        'imposto layout grafico 
        strTitle = lng_Gets(IDS.Autozero_bilance)
        strMsgVal = lng_Gets(IDS.Rimuovere_le_bottiglie_in_oil_tracciante_ed_out_oil) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
        app_InitCtls(CTL.last - 1)
        With gCtl
            Dim i As Integer
            Dim o As Integer = 10
            Dim t As Integer
            t = 0
            i = CTL.LBLTITLE
            .Ctl(i).Text = strTitle
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, o, 40)
            i = CTL.LBLMSGVAL
            .Ctl(i).Text = strMsgVal
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, o, 70, , 60)
            i = CTL.BTNESC
            .Ctl(i).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
            i = CTL.BTNOK
            .Ctl(i).Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
            With fMain
                .SuspendLayout()
                For i = 0 To CTL.last - 1
                    gCtl.Ctl(i).ctl.Visible = True
                    .Controls.Add(gCtl.Ctl(i).ctl)
                Next
                .ResumeLayout(False)
            End With

        End With
    End Function

    Sub wTaratureVeloci_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2, a value no state has, so the first state reached is always logged.
        Static stsold As Integer = -2
        Dim blnc As Boolean
        Dim itm As IOMSG = -1
        Dim key As Integer = -1
        Dim opt As Integer = -1
        Dim pag As PAG
        'gestione input
        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then key = intParam
        If intMode = AUTOMA.IOMESSAGE Then itm = intParam : opt = intOption
        If itm > -1 Then io_DebugString("     !app MSG: " & itm.ToString(), False)
        ' Option 2 marks the run as aborted by the program unless the user already aborted it; any
        ' completion moves to LAYOUTFINALE, handled within this same call.
        If itm = IOMSG.PROCEDURECOMPLETE Then
            If opt = 2 Then
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If
' States that set blnc jump back here, which chains init, LAYOUT and STARTPROCEDURE within one
' call.
SM_state:
        blnc = False

        Application.DoEvents()

        'gestione stato automa
        If intSts <> stsold Then
            stsold = intSts
            io_DebugString("   #app STS: " & intSts.ToString(), False)
        End If
        Select Case intSts
            '=================================================
            Case STS.init
                app_TogliControlli(fMain, False)
                blnc = True
                intSts = STS.LAYOUT
                '=================================================
            Case STS.LAYOUT
                'imposto layout
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.STARTPROCEDURE
                blnc = True
                '=================================================
            Case STS.STARTPROCEDURE
                ' blnc stays False, so the loop stops and INPUTZERO waits for a later key call.
                intSts = STS.INPUTZERO
                io_GoProcedure(modIo.IOPROC.TARATUREVELOCI, 0)
                '===============xxxxxxxxxxxx=======================
            Case STS.INPUTZERO
                If key > -1 Then
                    Select Case key
                        ' This page reads esc and ok as keys 2 and 3, unlike the temperature page,
                        ' which uses 8 and 9.
                        Case 2 'esc
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        ' OK sends its answer right away and hides both buttons, so no second
                        ' answer can be sent while the procedure runs.
                        Case 3 'ok
                            io_SetValue(IOTODLL.AD_USER, 1)
                            str = lng_Gets(IDS.Attendere)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intSts = STS.WAITPHASE
                    End Select
                End If
                '=================================================
            Case STS.WAITPHASE
                '=================================================
            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                'prossima pagina 
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                ' The abort message names the user or the program, depending on which flag is set.
                If gblnAbortUser = True Or gblnAbortProc = True Then
                    str = lng_Gets(IDS.Taratura_annullata) & vbLf _
                    & strTitle & vbLf _
                    & "(" & IIf(gblnAbortUser = True, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    Dim h As Integer
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & strTitle & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    'R1234YF_gz
                    h = app_FileChksum(App.strPath & "R1234YF_gz.ini")
                    gauIni(23).Val = CStr(h)
                    app_IniWriteVal(23)
                End If
                '=================================================
            Case STS.WAITFINALE
                ' Any key leaves the final screen, and pag carries the result of app_GotoPag to
                ' app_StartPag.
                If key > -1 Then
                    blnc = True
                    intSts = STS.done
                    pag = app_GotoPag(gPagp)
                End If
                '=================================================
            Case STS.done
                'da fare prima di chiudere la pagina
                If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO)
                If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                ' -1 matches no state, so further calls do nothing until the next INIT.
                intSts = -1
                app_StartPag(gPag, , pag)
        End Select
        If blnc = True Then GoTo SM_state
    End Sub

End Module
