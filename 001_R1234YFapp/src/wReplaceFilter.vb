' Runs the filter-replacement screen as a state machine that is re-entered for every UI and IO
' event. wReplaceFilter_Automa receives a mode: 1 restarts at init, 2 forces a state, 3 delivers
' the index of a pressed control, and 4 delivers an IO message with its data word. The first
' states build the controls through CtlSetup and start the IO replacement procedure. Later phase,
' warning and error messages from IO show prompts or the serial input, and the user's OK or ESC is
' sent back with io_SetValue. On completion the final states may show an abort message, then tear
' down and change page, with state kept in module fields and static locals between calls.
Option Explicit On
Imports System

Module wReplaceFilter

    ''' <summary>
    ''' Indexes into gCtl.Ctl and also the button ids that arrive with mode 3. last is not a
    ''' control: it gives the count, so 0 To CTL.last - 1 covers all five. The enum order, not the
    ''' setup order in CtlSetup, fixes each index.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE
        TXTSERIAL
        LBSERIAL
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' States of wReplaceFilter_Automa. After done, intSts is set to -1, which matches no case, so
    ''' the machine stays idle until a call with mode 1 restarts it.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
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
    ''' Current state. It persists across calls, because each event is a separate call into the
    ''' automaton.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Shared scratch string for the unknown-phase page sign and for message box text.
    ''' </summary>
    Private str As String
    ''' <summary>
    ''' Module-level counter. It is used by the hide-all loop for the clearing phase and is passed
    ''' to io_GetData when the filter weight is read.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Filter weight read from IO for the last-replacement warning. It is shown in the weight unit.
    ''' </summary>
    Private sngFilterWeight As Single

    ''' <summary>
    ''' Handler registered in CtlSetup and unregistered in the done state, only when the metric is
    ''' EN. On a pressure-unit event with param2 = 0, it repaints the separator area at the same
    ''' spot with a placeholder and forwards param1.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As modApp.EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case modApp.EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Creates every control, sets its text from the language table and lays it out. It then adds
    ''' all controls to fMain hidden, because each IO phase decides later which ones to show.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        ' Passes CTL.last - 1, i.e. 4, the same upper index the add loop below uses.
        modAppLayout.app_InitCtls(CTL.last - 1)   'totale controlli interfaccia

        i = CTL.LBLTITLE  'Titolo --------------------------------
        gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Cambio_filtro)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        i = CTL.LBSERIAL  'Label Serial Num ------------
        gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Numero_seriale_filtro)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.DESMINI, 10, 90, 230, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        i = CTL.TXTSERIAL
        gCtl.Ctl(i).Text = ""
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.INPUTUSER, 110, 110, 115, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, 10, "", Drawing.ContentAlignment.TopRight)
        ' Turned off so that the letters A-F of a hexadecimal serial can be typed.
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = False

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Esc)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.ESC, modAppLayout.CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Ok)
        modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.OK, modAppLayout.CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        ' Layout is suspended while the controls are added, so fMain is not re-laid out on each
        ' Add. ResumeLayout(False) does not force an immediate layout pass.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

        ' Must stay paired with the unregistration in the done state, or the handler keeps firing
        ' after leaving this page.
        If gidMetrica = GMETRICA.EN Then
            modAppLayout.app_EventLayout(modApp.EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If

        If gblnViewSeparator Then
            ' The -9999 sentinel differs from any reading, so the next automaton call sees a
            ' change and paints the real separator pressure over this placeholder.
            gsngPressureSeparatorPrec = -9999
            modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, "...", -1)
        End If

    End Function

    ''' <summary>
    ''' Returns False for an empty string. Otherwise each character is upper-cased and looked up
    ''' with InStr, and a 0 result means it is not a hex digit. "00a1FF" gives True; "12G4" stops at
    ''' G and gives False, as would any space.
    ''' </summary>
    Public Function IsHex(ByVal value As String) As Boolean
        Dim i As Integer

        IsHex = True
        If (Len(value) = 0) Then
            IsHex = False
            Exit Function
        End If
        For i = 1 To Len(value)
            If InStr("0123456789ABCDEF", UCase(Mid(value, i, 1))) = 0 Then
                IsHex = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' intMode 0 runs the state loop with no event. intParam is the state (mode 2), the button id
    ''' (mode 3) or the IO message (mode 4), and intOption is the message data word. intStsPre
    ''' starts at -2 so the first state is always logged. The filter-remove flag is static so it
    ''' survives until the final states.
    ''' </summary>
    Public Sub wReplaceFilter_Automa(Optional ByVal intMode As Integer = 0, _
                                     Optional ByVal intParam As Integer = -1, _
                                     Optional ByVal intOption As Integer = -1)
        Dim blnVisible As Boolean
        Dim blnPass As Boolean
        Dim fsid As modIo.FSID
        Dim lngChar As Integer
        Dim j As Integer
        Dim IoMsg As modIo.IOMSG
        Dim intButtonId As Integer
        Dim strPressure As String
        Dim intLen As Integer
        Dim strSerial As String
        Static intStsPre As Integer = -2
        Dim pagid As modApp.PAG = modApp.PAG.init
        Static blnEsciProcDopoMsgFilterRemove As Boolean = False

        ' -1 means no button and no IO message in this call, so state checks on them fail unless
        ' the mode supplied one.
        intButtonId = -1
        IoMsg = -1
        j = -1
        lngChar = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intButtonId = intParam
        If intMode = 4 Then
            IoMsg = intParam
            j = intOption
        End If

        ' Refreshes the separator, low-pressure and cylinder readings on every call, whatever the
        ' event.
        fMain.lblDbg.Text = "Sep=" & io_strConvert(modIo.ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & io_strConvert(modIo.ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(modIo.ADCVAL.P3_BOMBOLA, -999999, False)

        ' Logs each IO message except the one-second tick, which would flood the log.
        If IoMsg > -1 AndAlso _
           IoMsg <> modIo.IOMSG.ORARIO1SEC Then io_DebugString("     !app MSG: " & IoMsg.ToString, False)

        ' For these messages, j packs display flags in its high 16 bits and a code in its low 16
        ' bits. Example: j = &H3000A gives lngChar = &H30000 and j = 10. Bit &H20000 shows ESC and
        ' bit &H10000 shows OK, because a nonzero And result converts to True.
        If IoMsg = modIo.IOMSG._ERROR Or IoMsg = modIo.IOMSG._WARNING Or IoMsg = modIo.IOMSG.FASE_START Then
            lngChar = j And &HFFFF0000
            j = j And 65535
            blnVisible = ((lngChar) And &H20000)   'abort polling
            modAppLayout.gCtl.Ctl(CTL.BTNESC).ctl.Visible = blnVisible
            blnVisible = ((lngChar) And &H10000)
            modAppLayout.gCtl.Ctl(CTL.BTNOK).ctl.Visible = blnVisible
        End If

        '--------------------MESSAGE FROM IO----------------------
        If IoMsg = modIo.IOMSG.FASE_START Then

            ' After unpacking, the low word is the phase id.
            fsid = j
            app_GetProcPhase_RemoteAssistance(fsid)

            ' Each new phase hides the progress bar; a later INTERVALTIME message shows it again.
            If gblnPrgBarView Then modAppLayout.app_ProgressBar(False, modAppLayout.PROGRESSTYP.SETUP, 0, 100)
            io_DebugString("       *app PHA: " & fsid.ToString, False)
            ' Fetches the IO text for this phase into gstrMsgFromDll and displays it.
            modIo.io_GetString(0, modApp.gstrMsgFromDll)
            fMain.lblDbgString.Text = modApp.gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case fsid
                ' Hiding every control here also overrides the button flags applied just above, so
                ' this waiting phase shows only the title. A non-empty gstrProcedureInProgress is
                ' prefixed to the title.
                Case modIo.FSID.REPLACEF_CLEAR 'Attesa di svuotamento olio
                    modAppLayout.app_PageSign("U90")
                    For i = 0 To CTL.last - 1 : modAppLayout.gCtl.Ctl(i).ctl.Visible = False : Next
                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Text = modLingue.lng_Gets(modLingue.IDS.Cambio_filtro) & vbLf & _
                                                                       modLingue.lng_Gets(modLingue.IDS.Attesa_pulizia_filtro)
                    Else
                        modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & vbLf & _
                        modLingue.lng_Gets(modLingue.IDS.Cambio_filtro) & " " & modLingue.lng_Gets(modLingue.IDS.Attesa_pulizia_filtro)
                    End If
                    modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                ' Shows the serial label, the input with focus and OK. ESC is hidden whatever the
                ' flags say. User input is then handled by INPUT_USER.
                Case modIo.FSID.REPLACEF_ENTER_SERIAL
                    modAppLayout.app_PageSign("U91")
                    If gstrProcedureInProgress = "" Then
                        modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Text = modLingue.lng_Gets(modLingue.IDS.Cambio_filtro)
                    Else
                        modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & vbLf & modLingue.lng_Gets(modLingue.IDS.Cambio_filtro)
                    End If
                    modAppLayout.gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    modAppLayout.gCtl.Ctl(CTL.LBSERIAL).ctl.Visible = True
                    modAppLayout.gCtl.Ctl(CTL.TXTSERIAL).ctl.Visible = True
                    modAppLayout.gCtl.Ctl(CTL.TXTSERIAL).ctl.Focus()
                    modAppLayout.gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    modAppLayout.gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    intSts = STS.INPUT_USER
                Case Else
                    ' Unknown phase: the page sign is "?" followed by the numeric phase padded
                    ' with "?" to three characters, e.g. 7 gives "?7??". The title shows the enum
                    ' name, and the state is left unchanged.
                    str = "?" & CStr(fsid).PadRight(3, "?"c)
                    modAppLayout.app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = fsid.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        If IoMsg = modIo.IOMSG.INTERVALTIME Then
            ' j is the total interval. It is kept as text for the per-second "elapsed/total"
            ' label, and the progress bar is set up with j as its maximum.
            modApp.gstrTTime = CStr(j)
            fMain.lblDbg2.Text = modApp.gstrTTime
            modAppLayout.app_ProgressBar(True, modAppLayout.PROGRESSTYP.SETUP, 0, j)
        End If

        If IoMsg = modIo.IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = CStr(j) & "/" & modApp.gstrTTime
            ' On each one-second tick, j is the elapsed value, but only while the progress bar is
            ' visible.
            modAppLayout.app_ProgressBar(True, modAppLayout.PROGRESSTYP.VALUE, j, 100)
        End If

        '----------------------Solo del pannello---------------------
        If gblnViewSeparator AndAlso _
            gsngPressureSeparatorPrec <> modIo.gauAdc(modIo.ADCVAL.P2_SEPARATORE).s Then

            ' Repaints only when the separator reading differs from the last painted value, so the
            ' panel is not redrawn on every call.
            gsngPressureSeparatorPrec = modIo.gauAdc(modIo.ADCVAL.P2_SEPARATORE).s
            strPressure = modAppLayout.app_ValVideo(modAppLayout.DIMENSION.PRESSIONE, modIo.gauAdc(modIo.ADCVAL.P2_SEPARATORE).s, _
                                            False, -1, 0, -1)
            modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, strPressure, -1)
        End If

        If IoMsg = modIo.IOMSG.PROCEDURECOMPLETE Then
            ' A result of 2 or more means the procedure ended abnormally. gblnAbortProc is raised
            ' only if the user had not aborted, so the final message names a single cause.
            If j >= 2 Then
                gblnAbortProcId = j   'solo a fini di log
                If Not gblnAbortUser Then gblnAbortProc = True   'eseguo in modo da passare attraverso i vari stati
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' A state that sets blnPass makes the loop run again at once, so init, LAYOUT and done
        ' chain within one call. A state waiting for an event leaves it False and the loop exits.
        ' The button id is cleared after the first pass so only one state consumes a click.
        Do
            blnPass = False

            Application.DoEvents()
            ' Logs only on state changes; intStsPre is static for that reason.
            If intSts <> intStsPre Then intStsPre = intSts : io_DebugString("   #app STS: " & intSts.ToString, False)

            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls from fMain and clears the filter-remove
                    ' flag left by an earlier run.
                    app_TogliControlli(fMain, False)
                    blnPass = True : blnEsciProcDopoMsgFilterRemove = False
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnPass = True
                    intSts = STS.STARTPROCEDURE

                    '------------------------------START PROCEDURE---------------------------------
                Case STS.STARTPROCEDURE
                    ' The state is set before starting the procedure and blnPass stays False.
                    ' PROCEDURESTART is therefore awaited on a later call in RUNPROCEDURE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(modIo.IOPROC.REPLACEFILTER, 0)
                Case STS.RUNPROCEDURE
                    If IoMsg = modIo.IOMSG.PROCEDURESTART Then
                        ' Resets the recovered-oil total for this run.
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE
                    Select Case IoMsg
                        '---------------PHASI----------------
                        Case modIo.IOMSG._WARNING
                            ' j is the warning code. Each handled code opens a message box and
                            ' waits in EWID_WAITUSER; other codes are ignored.
                            Select Case j
                                Case modIo.FSID.CHECK_lAST_REPLACE_FILTER_ALT
                                    ' Reads the filter's weight-based life and asks whether to
                                    ' replace the filter.
                                    io_GetData(modIo.TYPEDATA.P00, 3, sngFilterWeight, i)
                                    str = lng_Gets(IDS.Tempo_vita_filtro_COLON) & " " & _
                                          app_ValVideo(DIMENSION.PESOK, sngFilterWeight, False, -1, 0, -1) & " " & _
                                          app_GetsUdm(DIMENSION.PESOK) & vbLf & _
                                          lng_Gets(IDS.Sostituire_filtro_QUESTION)
                                    app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, str, -1, True, "")
                                        intSts = STS.EWID_WAITUSER

                                Case modIo.FSID.REPLACEF_REMOVE_FILTER_ALT
                                    str = lng_Gets(IDS.Replace_Filter) & vbLf & _
                                          lng_Gets(IDS.Turn_unit_off_remove_shroud_and_replace_filter) & vbLf & _
                                          lng_Gets(IDS.Identifier_filter_and_identifier_sample_hose_assembly) & vbLf & _
                                          lng_Gets(IDS.Premere_OK_per_continuare)
                                    app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, str, -1, False, "")
                                        ' Set once the user has been told to turn the unit off and
                                        ' replace the filter. LAYOUTFINALE then skips the abort
                                        ' message and goes straight to standby.
                                        blnEsciProcDopoMsgFilterRemove = True
                                        intSts = STS.EWID_WAITUSER

                                Case modIo.FSID.REPLACEF_REMOVE_FILTER
                                    str = lng_Gets(IDS.Replace_Filter) & vbLf & _
                                          lng_Gets(IDS.Turn_unit_off_remove_shroud_and_replace_filter) & vbLf & _
                                          lng_Gets(IDS.Premere_OK_per_continuare)
                                    app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, str, -1, False, "")
                                        blnEsciProcDopoMsgFilterRemove = True
                                        intSts = STS.EWID_WAITUSER

                                End Select

                            '---------------ERRORI----------------
                        Case modIo.IOMSG._ERROR
                            Select Case j
                                ' A rejected serial shows an alarm; confirming it returns to
                                ' WAITPHASE.
                                Case modIo.FSID.REPLACEF_ENTER_SERIAL_ERR
                                    str = lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Numero_di_serie_Errato)
                                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, str, -1, False, "")
                                        intSts = STS.EWID_WAITUSER
                            End Select
                      End Select

                Case STS.INPUT_USER
                    ' Only a button id within the control range is accepted.
                    If intButtonId > -1 And intButtonId < CTL.last Then
                        Select Case intButtonId
                            Case CTL.BTNOK
                                ' Accepts only exactly 10 hex characters, split 4 + 6. Example:
                                ' "1A2B003F4C" gives &H1A2B = 6699 in gauDat(0) and &H003F4C =
                                ' 16204 in gauDat(1). OK is then reported to IO as 1.
                                intLen = gCtl.Ctl(CTL.TXTSERIAL).ctl.Text.Length
                                strSerial = gCtl.Ctl(CTL.TXTSERIAL).ctl.Text

                                strSerial.TrimEnd(" ")
                                If (intLen = 10 And IsHex(strSerial)) Then
                                    gauDat(0).s = Convert.ToInt32(strSerial.Substring(0, 4), 16)   'prime 4 cifre
                                    gauDat(1).s = Convert.ToInt32(strSerial.Substring(4, 6), 16)   'ultime 6 cifre
                                    gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    intSts = STS.WAITPHASE
                                    '---AN #25963
                                    'legacy non ho la risposta se va avanti o meno ad intervalli
                                    io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                ElseIf (gblnMsgBoxView) Then
                                    ' If a message box is already open, OK only closes it.
                                    ' Otherwise it opens the "serial incomplete" box, so alternate
                                    ' presses toggle the box.
                                    modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                                Else
                                    str = vbLf & lng_Gets(IDS.Numero_seriale_non_completo)
                                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, str, -1, False, "")
                                End If
                            Case CTL.BTNESC
                                ' ESC is reported as 2, and the state remains INPUT_USER until IO
                                ' answers.
                                io_SetValue(modIo.IOTODLL.AD_USER, 2)
                        End Select
                    End If
                ' Clicks on hidden controls are ignored, so only the buttons enabled by the
                ' message flags count. The box is closed, both buttons are hidden, OK sends 1 and
                ' any other button sends 2, and the state returns to WAITPHASE.
                Case STS.EWID_WAITUSER
                    If intButtonId > -1 And intButtonId < CTL.last Then
                        If gCtl.Ctl(intButtonId).ctl.Visible Then
                            If (gblnMsgBoxView) Then
                                modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If intButtonId = CTL.BTNOK Then
                                'questo è solo banalemente allertare il Msg
                                io_SetValue(modIo.IOTODLL.AD_USER, 1)
                            Else
                                '---AN #25963
                                'Legacy... pare che fosse solo un "as if"... forse per compatibilitàla...
                                io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' ESC is shown only when vehicle data is selected, since only then is there a
                ' yes/no question. After an abort, the alarm names User or Program as the cause.
                ' When data is selected and gblnAsanetProcedure is off, it also asks whether to
                ' delete it (ESC = No, OK = Yes).
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    End If
                    If Not blnEsciProcDopoMsgFilterRemove And (gblnAbortUser Or gblnAbortProc) Then
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                  "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & vbLf & _
                                  lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                  "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        End If
                        modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        ' A normal end, or an end after the filter-remove message, skips
                        ' WAITFINALE and falls through to done in the same call, targeting the
                        ' standby page.
                        gblnTUVShutdown = True   'avvisa che procedura terminata in modo improvviso o preconcordato (blnAbortEsterno...)
                        blnPass = True : intSts = STS.done : pagid = app_GotoPag(modApp.PAG.STBY)
                    End If

                Case STS.WAITFINALE
                    ' OK with vehicle data selected clears both selection flags; ESC keeps them.
                    ' Either way the screen finishes and the target page is gPagp.
                    If intButtonId > -1 And intButtonId < CTL.last Then
                        If gCtl.Ctl(intButtonId).ctl.Visible Then
                            If (gblnMsgBoxView) Then
                                modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                                Select Case intButtonId
                                    Case CTL.BTNOK
                                        'annulla tutto quello che c'è da cancellare
                                        gblnDbAutoSelected = False : gblnDbPersonalSelected = False
                                    Case CTL.BTNESC
                                End Select
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnPass = True : intSts = STS.done : pagid = app_GotoPag(modApp.gPagp)
                        End If
                    End If

                ' Teardown: it unregisters the unit handler, repaints the separator area as
                ' background and hides the debug labels, message box and progress bar. It then
                ' puts IO back to IDLE and starts page gPag, passing the chosen target page.
                Case STS.done
                    If blnPass Then io_DebugString("Aiuto: blnInterno settato!!", False)

                    If gidMetrica = GMETRICA.EN Then
                        modAppLayout.app_EventLayout(modApp.EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If

                    If gblnViewSeparator Then
                        gsngPressureSeparatorPrec = -9999
                        modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDO, "...", -1)
                    End If

                    ' Forces the loop to exit after teardown.
                    blnPass = False
                    fMain.lblDbg.Visible = False : fMain.lblCount.Visible = False : fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then modAppLayout.app_ProgressBar(False, modAppLayout.PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    ' -1 parks the machine until a mode 1 call. intStsPre = -2 makes the next run
                    ' log its first state.
                    intSts = -1 : intStsPre = -2
                    app_StartPag(gPag, -1, pagid)

            End Select
            If Not blnPass Then Exit Do
            intButtonId = -1
        Loop

    End Sub

End Module
