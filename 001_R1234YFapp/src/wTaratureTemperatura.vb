''' <summary>
''' Runs a temperature probe calibration page as a state machine that is called again for each init,
''' key, state-jump or I/O message event. On init it picks the probe from the current page and
''' builds the controls through CtlSetup. It then starts the calibration procedure in the I/O layer.
''' The user types a reference temperature, which is checked, converted to the EU metric if needed
''' and passed to the I/O layer. Later I/O messages update the live reading, ask the user to
''' confirm, or end the procedure. On success a checksum of R1234YF_gz.ini goes into ini entry 23,
''' and any key then leaves through app_GotoPag(gPagp) and app_StartPag.
''' </summary>
Module wTaratureTemperatura

    ''' <summary>
    ''' Kept at module level because LAYOUTFINALE reuses the title built by CtlSetup in its
    ''' completion or abort message.
    ''' </summary>
    Dim strTitle As String = "(title)"
    Dim strMsgVal As String = "(msgval)"

    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        TXTTEMPDES
        TXTTEMP
        TXTTEMPUDM
        LBLTEMPDES
        LBLTEMP
        LBLTEMPUDM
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
        WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    Dim intSts As STS
    Dim sng As Single
    Dim str As String
    Dim strVal As String
    Dim sngVal As Single
    ''' <summary>
    ''' Set in the init state from gPag and used both for the title in CtlSetup and as the argument
    ''' to io_GoProcedure; if gPag is neither T50 nor T60 it keeps whatever value it had before.
    ''' </summary>
    Dim qualetaratura As modIo.ADCVAL
    Dim sngRiferimento As Single
    ''' <summary>
    ''' Reset to False before every OK validation, so a result from an earlier attempt never carries
    ''' over.
    ''' </summary>
    Dim blnOkInput As Boolean = False

    ''' <summary>
    ''' Builds the title from qualetaratura, so it must run after the init state has chosen the
    ''' probe; every CTL entry before last is laid out here and then added to fMain by the loop at
    ''' the end.
    ''' </summary>
    Private Function CtlSetup() As Integer
        'imposto layout grafico 
        strTitle = lng_Gets(IDS.Taratura)
        Select Case qualetaratura
            Case ADCVAL.T1_AMBIENT
                strTitle &= " " & lng_Gets(IDS.T1_ext)
            Case ADCVAL.T3_BOMBOLA
                strTitle &= " " & lng_Gets(IDS.T3_Bombola)
        End Select
        strMsgVal = lng_Gets(IDS.Inserire_sonda_temperatura_di_riferimento) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
        app_InitCtls(CTL.last - 1)
        With gCtl
            Dim i As Integer
            Dim o As Integer = 10
            Dim t As Integer
            t = 0
            i = CTL.LBLTITLE
            .Ctl(i).Text = strTitle
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, o, 35)
            i = CTL.LBLMSGVAL
            .Ctl(i).Text = strMsgVal
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, o, 65, , 60)
            t = 130
            i = CTL.TXTTEMPDES
            .Ctl(i).Text = lng_Gets(IDS.Rif) & " " & app_GetsUdm(DIMENSION.TEMPERATURA)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, t)
            i = CTL.TXTTEMP
            .Ctl(i).Text = ""
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 167, t, , , , , 4, "000.0")
            CType(.Ctl(i).ctl, clsEditMobile).Numeric = True
            i = CTL.TXTTEMPUDM
            .Ctl(i).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, t + 8)
            t += 35
            i = CTL.LBLTEMPDES
            .Ctl(i).Text = lng_Gets(IDS.Reale)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, t)
            i = CTL.LBLTEMP
            .Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, t)
            i = CTL.LBLTEMPUDM
            .Ctl(i).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, t + 8)
            i = CTL.BTNESC
            .Ctl(i).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
            i = CTL.BTNOK
            .Ctl(i).Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
            ' Suspending layout while the controls are added lets fMain rearrange them once
            ' instead of once per control.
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

    ''' <summary>
    ''' Each call handles at most one event, picked by intMode; key and itm stay at -1 when the call
    ''' carries no key or message, and the states test for that.
    ''' </summary>
    Sub wTaratureTemperatura_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2, a value no state has, so the first state reached is always written to the
        ' debug log.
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
        ' completion jumps to LAYOUTFINALE, which the Select below handles in this same call.
        If itm = IOMSG.PROCEDURECOMPLETE Then
            If opt = 2 Then
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If
        ' Option 6 brings back the buttons hidden after OK, closes the wait box and waits for the
        ' user to confirm the phase.
        If itm = IOMSG.FASE_START Then
            If opt = 6 Then
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                app_MsgBox(False, MSGBOXTYP.INFO)
                intSts = STS.WAITUSER
            End If
        End If
        ' Errors and warnings only show NaN and a timed alarm; the state is left unchanged.
        If itm = IOMSG._ERROR Or itm = IOMSG._WARNING Then
            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = "NaN"
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto) & vbLf & "(NaN)", 2000)
        End If
        If itm = IOMSG.DATVALUECHANGED Then
            'aggiorno valore corrente
            sngVal = modIo.gauDat(0).s
            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = app_ValVideo(DIMENSION.TEMPERATURA, sngVal)
        End If

' States that set blnc loop back here, so init, LAYOUT and STARTPROCEDURE all run within one INIT
' call.
SM_state:
        blnc = False

        ' Lets the UI repaint and handle input between chained states.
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
                Select Case gPag
                    Case PAG.T50
                        qualetaratura = ADCVAL.T1_AMBIENT
                    Case PAG.T60
                        qualetaratura = ADCVAL.T3_BOMBOLA
                End Select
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
                ' The state is set before the procedure starts, and blnc stays False, so the loop
                ' stops here and INPUTZERO waits for a later key call.
                intSts = STS.INPUTZERO
                io_GoProcedure(modIo.IOPROC.TARATURETEMPERATURA, qualetaratura)
                gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()
                '===============xxxxxxxxxxxx=======================
            Case STS.INPUTZERO
                If key > -1 Then
                    Select Case key
                        Case 8 'esc
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        Case 9 'ok
                            ' Example: an entry of "21,5 " becomes "21,5" and then "21.5", which
                            ' is accepted as 21.5; "-3" is rejected by the sign check below.
                            str = gCtl.Ctl(CTL.TXTTEMP).ctl.Text.TrimEnd(" ")
                            str = str.Replace(",", ".")
                            gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()
                            blnOkInput = False
                            If str <> "" AndAlso app_IsNumericString(str) Then
                                sngRiferimento = str
                                If sngRiferimento >= 0 Then
                                    blnOkInput = True
                                End If
                            End If
                            If blnOkInput = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                gCtl.Ctl(CTL.TXTTEMP).ctl.Focus()
                                ' Leaving here keeps the state at INPUTZERO, so the user can
                                ' correct the value and press OK again.
                                Exit Sub
                            End If
                            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                            gCtl.Ctl(CTL.LBLTEMP).ctl.Refresh()
                            ' The value sent to the I/O layer is always in the EU metric, whatever
                            ' units the screen shows.
                            If gidMetrica = GMETRICA.EN Then
                                sngRiferimento = app_ValConvert(sngRiferimento, DIMENSION.TEMPERATURA, GMETRICA.EN, GMETRICA.EU)
                            End If
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, sngRiferimento)
                            ' Reset after sending, so the next phase does not reuse the old
                            ' reference.
                            sngRiferimento = -1
                            str = lng_Gets(IDS.Attendere)
                            ' The buttons stay hidden until a FASE_START message with option 6
                            ' shows them again.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intSts = STS.WAITPHASE
                    End Select
                End If
                '=================================================
            Case STS.WAITPHASE
                '=================================================
            Case STS.WAITUSER
                If key > -1 Then
                    Select Case key
                        Case 8 'esc
                            io_SetValue(IOTODLL.AD_USER, 2)
                            intSts = STS.WAITPHASE
                        Case 9 'ok
                            ' The esc and ok keys send AD_USER 2 and 1, the same codes used while
                            ' entering the reference.
                            io_SetValue(IOTODLL.AD_USER, 1)
                            intSts = STS.WAITPHASE
                    End Select
                End If
                '=================================================
            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                'prossima pagina 
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                Dim h As Integer
                ' The abort message names the user or the program, depending on which flag is set.
                If gblnAbortUser = True Or gblnAbortProc = True Then
                    str = lng_Gets(IDS.Taratura_annullata) & vbLf _
                    & strTitle & vbLf _
                    & "(" & IIf(gblnAbortUser = True, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & strTitle
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    'R1234YF_gz
                    h = app_FileChksum(App.strPath & "R1234YF_gz.ini")
                    gauIni(23).Val = CStr(h)
                    app_IniWriteVal(23)
                End If
                '=================================================
            Case STS.WAITFINALE
                ' Any key leaves the final screen; pag keeps the result of app_GotoPag for
                ' app_StartPag in the done state.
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
                ' -1 matches no state, so later calls do nothing until the next INIT.
                intSts = -1
                app_StartPag(gPag, , pag)
        End Select
        If blnc = True Then GoTo SM_state
    End Sub

End Module
