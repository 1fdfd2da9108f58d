Option Explicit On
Option Infer Off

''' <summary>
''' This module is the state machine for the service leak test page; each IO message, key press or
''' restart calls it again.
''' </summary>
Module wServiceLeakTest

    'VARIABILI A LIVELLO DI MODULO

    'wServiceLeakTest_Automa
    Dim intSts As STS
    ''' <summary>
    ''' str and i are shared at module level by the automaton and its loops.
    ''' </summary>
    Dim str As String
    Dim i As Integer
    Dim sngFilterWeight As Single                  'Contiene il peso filtrato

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

    Private Enum CTL
        LBLTITLE
        LBLTIME
        LBLTIMEDES
        LBLTIMEUDM
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' This creates the page controls in CTL order, so each gCtl index equals its CTL value.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim idx As Integer

        'Init struttura gCtl
        modAppLayout.app_InitCtls(CInt(CTL.last) - 1)

        idx = CInt(CTL.LBLTITLE)
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Service_leak_test)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idx = CInt(CTL.LBLTIMEDES)
        gCtl.Ctl(idx).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idx = CInt(CTL.LBLTIME)
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idx = CInt(CTL.LBLTIMEUDM)
        gCtl.Ctl(idx).Text = "mm:ss"
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.UDM, 264, 148, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idx = CInt(CTL.BTNESC)
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idx = CInt(CTL.BTNOK)
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        'Aggiunta i Controlli al Form
        With fMain
            .SuspendLayout()
            ' Every control is added hidden; the phase and flag messages decide which ones to
            ' show.
            For idx = 0 To CInt(CTL.last) - 1
                gCtl.Ctl(idx).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(idx).ctl)
            Next
            ' Passing False skips an immediate layout pass; the controls already have explicit
            ' positions.
            .ResumeLayout(False)
        End With

    End Function

    '****************************************************************
    'Show Informazioni Procedura
    '
    'ATTENZIONE: aggiunti commenti su gblnOnchangePag
    '            gestione intervalli
    '****************************************************************
    Public Sub wServiceLeakTest_Automa(Optional ByVal intMode As Integer = 0, _
                                       Optional ByVal intParam As Integer = -1, _
                                       Optional ByVal intOption As Integer = -1)

        'Variabili
        Static lm As Integer = -2

        Dim blnInterno As Boolean
        ' PAG.init stays as the default unless WAITFINALE takes a page from app_GotoPag.
        Dim pp As PAG = PAG.init

        'gestione messaggi da IO con param che possono contenere codice_fase e cod_errore/warning
        Dim intFSID As FSID

        'Variabili
        Dim intPAR_is_ID As Integer = -1
        ' -1 means "no IO message in this call"; the debug filter below depends on it.
        Dim intMSGisIOMSG As IOMSG = CType(-1, IOMSG)
        Dim intOPTION_is_Parametro As Integer = -1  'Valore in millisecondi
        Dim intCODFLUSSO As Integer = -1


        'Set ingresso
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then intPAR_is_ID = intParam
        If intMode = 4 Then
            intMSGisIOMSG = CType(intParam, IOMSG)
            intOPTION_is_Parametro = intOption
        End If

        ' The debug labels show the three pressure readings on every call, whatever the message.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        If intMSGisIOMSG > CType(-1, IOMSG) AndAlso intMSGisIOMSG <> IOMSG.ORARIO1SEC Then _
            Io_DebugString("     !app MSG: " & intMSGisIOMSG.ToString, False)

        'MSG da IO con IDMSG + codice_fase + cod_errore/warning  --< parametro PARAM[1]
        If intMSGisIOMSG = IOMSG._ERROR Or intMSGisIOMSG = IOMSG._WARNING Or _
        intMSGisIOMSG = IOMSG.FASE_START Then

            'Disallineamento Comandi dal programma (IO):
            'quando viene inviato il comando "PROCEDURE_START" al programma
            '(che non ha ancora settato le modalità di OKESC), il programma interpreta
            'l'inizio procedura come inizio della fase in cui è stato messo in pausa ('waiting user')
            'e comanda quindi lo stato dei pulsanti EC/OK in funzione della fase.
            'In questo momento succede prima il MSG "FASE_START" e poi il motivo della pausa
            'che può essere: Cambio Litri, Confermare scarico, Confermare Carrello collegato
            intCODFLUSSO = intOPTION_is_Parametro And CInt(-65536)
            ' The low 16 bits carry the phase, warning or error code, and the high bits carry the
            ' button flags. For example, 196692 (&H30054) gives code 84 and intCODFLUSSO &H30000,
            ' so both ESC and OK are shown.
            intOPTION_is_Parametro = intOPTION_is_Parametro And 65535

            'abilita pulsanti ESC/OK
            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = CBool(intCODFLUSSO And 131072)
            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = CBool(intCODFLUSSO And 65536)

        End If

        'MSG ID_FASE da IO con IDMSG + costante(ID_FASE)  --< parametro PARAM[1]
        If intMSGisIOMSG = IOMSG.FASE_START Then

            'App elabora nuova informazione
            intFSID = CType(intOPTION_is_Parametro, FSID)
            app_GetProcPhase_RemoteAssistance(intFSID)

            ' Any progress bar left open is closed at each new phase.
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            Io_DebugString("       *app PHA: " & intFSID.ToString, False)

            'Aggiornamento classi
            Io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            'CANCELLAZIONE
            Select Case intFSID

                ' Every control is hidden first; index 0 is LBLTITLE, so only the title stays
                ' visible on entry.
                Case FSID.SERVICE_LEAK_TEST_START
                    app_PageSign("SL0")

                    'Cancellare anche voci extra se casomai la band è stata usata come settore
                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Visible = True

                    'Entrata procedura
                    intSts = STS.WAITPHASE

                Case FSID.SERVICE_LEAK_TEST_PROCEDURE
                    app_PageSign("SL1")

                    'Cancellare anche voci extra se casomai la band è stata usata come settore
                    For i = 0 To -9
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Text = lng_Gets(IDS.Service_leak_test)
                    gCtl.Ctl(0).ctl.Visible = True
                    ' Index 2 is LBLTIMEDES, so in this phase the time caption is replaced by the
                    ' pressurisation text and the label is widened to fit it.
                    gCtl.Ctl(2).ctl.Width = 230
                    gCtl.Ctl(2).ctl.Text = lng_Gets(IDS.Pressurizzazione_ELLIPSIS)
                    gCtl.Ctl(CInt(CTL.LBLTIMEDES)).ctl.Visible = True

                    'Entrata procedura
                    intSts = STS.WAITPHASE

                Case Else
                    'info temporanea!!:
                    str = "?" & CStr(intFSID).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = intFSID.ToString
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

            End Select

        End If

        'MSG INTERVALTIME
        If intMSGisIOMSG = IOMSG.INTERVALTIME Then
            ' The total interval is kept so later one-second ticks can show "elapsed/total", for
            ' example "37/120".
            gstrTTime = CStr(intOPTION_is_Parametro)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intOPTION_is_Parametro)
        End If

        If intMSGisIOMSG = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(intOPTION_is_Parametro) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intOPTION_is_Parametro, 100)
            End If
        End If

        'MSG PROCEDURECOMPLETE
        If intMSGisIOMSG = IOMSG.PROCEDURECOMPLETE Then
            ' Parameter 2 means the machine ended the procedure; it counts as a program abort only
            ' when the user has not already aborted.
            If intOPTION_is_Parametro = 2 AndAlso gblnAbortUser = False Then gblnAbortProc = True
            intSts = STS.LAYOUTFINALE
        End If


        ' States that set blnInterno run straight on in the same call (init, LAYOUT,
        ' STARTPROCEDURE). Any other state runs once and then waits for the next message or key.
        While True
            blnInterno = False

            ' Pending UI events are handled on each pass of the loop, so the screen stays
            ' responsive while states chain.
            Application.DoEvents()

            'Debug
            If intSts <> lm Then lm = CInt(intSts) _
                : Io_DebugString("   #app STS: " & intSts.ToString, False)


            'Stato SETUP: inizializzazioni
            Select Case intSts

                Case STS.init
                    'Togli tutti i controlli dalla finestra
                    app_TogliControlli(fMain, False)

                    blnInterno = True
                    intSts = STS.LAYOUT

                    '################################################
                Case STS.LAYOUT
                    'setup proprio del menu 
                    CtlSetup()

                    'gestione primo ingresso
                    gblnOnChangePag = False

                    blnInterno = True
                    intSts = STS.STARTPROCEDURE

                    '################################################
                Case STS.STARTPROCEDURE
                    ' The state is set before the start command, so if this routine is entered
                    ' again during the call it sees RUNPROCEDURE and does not start the procedure
                    ' a second time.
                    intSts = STS.RUNPROCEDURE

                    Io_GoProcedure(IOPROC.SERVICE_LEAK_TEST, 0)

                    '################################################
                Case STS.RUNPROCEDURE

                    If intMSGisIOMSG = IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If

                    '################################################
                Case STS.WAITPHASE

                    Select Case intMSGisIOMSG

                        'MESSAGGIO WARNING
                        Case IOMSG._WARNING

                            ' Warning codes without a case leave the state unchanged, so the
                            ' automaton keeps waiting for the next phase.
                            Select Case CInt(intOPTION_is_Parametro)

                                Case 209
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                    intSts = STS.EWID_WAITUSER

                                Case 94
                                    'messaggio VERDE:  Scollegare tubi alta e bassa pressione
                                    str = lng_Gets(IDS.Service_leak_test) & vbLf _
                                        & lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf _
                                        & lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & vbLf _
                                        & lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                                    Io_DisconnectHosesBeep()
                                    app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)
                                    intSts = STS.EWID_WAITUSER

                                Case 84
                                    'messaggio BLU: Procedura concoma
                                    str = lng_Gets(IDS.Procedura_completata) & vbLf _
                                          & lng_Gets(IDS.Premere_OK_per_confermare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                    intSts = STS.EWID_WAITUSER
                            End Select

                            'MESSAGGIO ERRORE
                        Case IOMSG._ERROR
                            ' Any error code other than 96 leaves the state in WAITPHASE.
                            Select Case CInt(intOPTION_is_Parametro)
                                Case 96
                                    'messaggio ROSSO: Refrigerante insufficente. Riprovare?
                                    str = lng_Gets(IDS.Errore) & vbLf _
                                           & lng_Gets(IDS.Refrigerante_insuff_EXCLAMATION) & vbLf _
                                           & lng_Gets(IDS.Riprovare_QUESTION)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, True, "")

                                    intSts = STS.EWID_WAITUSER
                            End Select

                        Case IOMSG.DATVALUECHANGED
                            'Ricevuto messaggio che un GADAT(x) è cambiato di valore (tempo)
                            '(GADAT[0] = cuGADAT_AUX4_WAIT, unica costante esistente)

                            'Messaggio efficace solo durante STARTTEST
                            Dim sngTime As Single
                            sngTime = gauDat(0).s

                            i = CInt(Math.Floor(CDbl(sngTime / 60)))
                            ' For example, 125 seconds is shown as "2:05".
                            str = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(sngTime Mod 60))
                            Try
                                ' Only option 0 writes the elapsed time into LBLTIME.
                                Select Case intOption
                                    Case 0
                                        gCtl.Ctl(CInt(CTL.LBLTIME)).ctl.Text = str
                                End Select
                            Catch ex As Exception
                                Io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)", False)
                            End Try

                    End Select

                    '################################################
                Case STS.INPUT_USER
                    'Input da utente (utilizza ID del pulsante ricevuto con MSG da IO
                    '(in questo framework l'ordine dei pulsanti è ESC, OK
                    '================================================================

                    If intPAR_is_ID > -1 And intPAR_is_ID < CInt(CTL.BTNOK) + 1 Then

                        'Azione associata al pulsante premuto
                        'e predisposizione al comando successivo
                        gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                        gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                        Select Case intPAR_is_ID
                            ' INPUT_USER is reached only through intMode 2. OK goes back to
                            ' WAITPHASE, while ESC sends 2 and stays in this state.
                            Case CInt(CTL.BTNOK)
                                gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Focus()
                                intSts = STS.WAITPHASE

                                'Comando in output: AD_USER
                                Io_SetValue(IOTODLL.AD_USER, 1)
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                            Case CInt(CTL.BTNESC)
                                'Comando in output: AD_USER
                                Io_SetValue(IOTODLL.AD_USER, 2)

                        End Select
                    End If

                    '################################################
                Case STS.EWID_WAITUSER
                    'Attesa comando da MSG da IO      (EWID)
                    'con parametro ID del pulsante premuto
                    '====================================================
                    If intPAR_is_ID > -1 And intPAR_is_ID < CInt(CTL.BTNOK) + 1 Then
                        ' A key is accepted only if its control is visible, so a button hidden by
                        ' the flag bits is ignored.
                        If gCtl.Ctl(intPAR_is_ID).ctl.Visible Then

                            'Predisposizione al comando successivo
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            'Comando in output: AD_USER
                            If intPAR_is_ID = CInt(CTL.BTNOK) Then
                                Io_SetValue(IOTODLL.AD_USER, 1)
                                ' Confirming with OK cancels an earlier user abort, so the final
                                ' page will not report it.
                                If gblnAbortUser Then gblnAbortUser = False
                            Else
                                Io_SetValue(IOTODLL.AD_USER, 2)
                            End If

                            'Impost. azzero permette controllo in fase relativa del tasto premuto
                            gstrMsgProcedure = ""

                            intSts = STS.WAITPHASE
                        End If

                    End If

                    '################################################
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    'Messaggio su LblTopRegular
                    'Attiva entrambi i bottoni con descrizione (Esci, Conferma)
                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True

                    'Messaggio su LblTopRegular
                    If gblnAbortUser Or gblnAbortProc Then
                        str = lng_Gets(IDS.Procedura_annullata) & ControlChars.Lf _
                            & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        'messaggio BLU: Procedura concoma
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    End If

                    '################################################
                Case STS.WAITFINALE
                    'Attesa comando da IO (EWID)
                    'con parametro ID del pulsante premuto
                    '============================================
                    If intPAR_is_ID > -1 And intPAR_is_ID < CInt(CTL.BTNOK) + 1 Then
                        If gCtl.Ctl(intPAR_is_ID).ctl.Visible Then

                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            'Comando in output: nessuno
                            blnInterno = True
                            intSts = STS.done

                            'Prossima pagina che sarà visualizzata
                            pp = CType(app_GotoPag(gPagp), PAG)

                        End If
                    End If

                    ''################################################
                Case STS.done

                    If blnInterno Then Io_DebugString("Aiuto: blnInterno settato!!", False)
                    blnInterno = False

                    'Info di Debug
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    'Togli/Disattiva Eventuale Msgbox sulla top Logo,
                    'Togli/Disattiva Eventuale Barra di progresso
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    'Ritorno a IOIDLE
                    Io_GoProcedure(IOPROC.IDLE, 0)

                    ' -1 matches no state, so later calls do nothing in the Select until intMode 1
                    ' or 2 sets a state again. Resetting lm makes the next state change always
                    ' show in the debug log.
                    intSts = CType(-1, STS)
                    lm = -2

                    ' The next page opens only after the message box, progress bar and procedure
                    ' have been closed.
                    app_StartPag(CInt(gPag), -1, CInt(pp))

                    'Esce automa
                    Exit Sub


            End Select 'STATO int_Sts

            If Not blnInterno Then Exit While
            ' A button ID is used only once; clearing it stops a chained state from acting on the
            ' same press again.
            intPAR_is_ID = -1

        End While

    End Sub


End Module
