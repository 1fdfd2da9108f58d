' Runs the tank-refill screen as a state machine that the rest of the application drives by
' calling wTankRefill_Automa repeatedly: mode 1 restarts it, mode 2 forces a state, mode 3 passes
' the index of a clicked control, and mode 4 passes a message from modIo with its payload in
' intOption. Each call first reacts to the message: phase layout, countdown, refilled weight,
' procedure end, and error or warning boxes. It then runs the Do loop over intSts, which keeps
' advancing only while a state sets fine and otherwise returns until the next call. User answers
' go back through modIo.io_SetValue as AD_USER 1 for OK or 2 for ESC. CtlSetup builds the controls
' indexed by CTL, Stampa prints the failed gas-identify report, and the done state tears the
' screen down and opens the page returned by app_GotoPag.
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing

Module wTankRefill
    Private FontLabel1 As Font
    Private FontLabel2 As Font
    ''' <summary>
    ''' Public total of refilled refrigerant. RUNPROCEDURE sets it to 0 when PROCEDURESTART arrives.
    ''' Each DATVALUECHANGED message then overwrites it with modIo.gauDat(0).s and shows it in LBLRF
    ''' formatted as PESOK05, so it always holds the last value reported rather than a sum.
    ''' </summary>
    Public gsngRefrigeranteRefillato As Single = 0
    ''' <summary>
    ''' When True, LAYOUTFINALE skips the "tank fill completed" box and goes straight to done.
    ''' Warning 116 sets it and the LAYOUT state clears it, so it lasts for one run of the
    ''' procedure.
    ''' </summary>
    Private blnExitWithoutFinalMsg As Boolean = False
    ''' <summary>
    ''' Selects between the "identifier tested" and "identifier not tested" wording in the code-158
    ''' box and in the Stampa printout. Codes 155 and 156 set it, 145 clears it, and no other line
    ''' here changes it, so it keeps its value across runs until one of those codes arrives.
    ''' </summary>
    Private blnAnalyzerTest2 As Boolean = False

    '*** per aggiornare anche la versione java ***
    Private Enum CTL
        ''' <summary>
        ''' Each member is an index into gCtl.Ctl, so the order matters: LBLTITLE is 0 and BTNOK is
        ''' 11, which makes last equal to 12, the control count. The hide loops, app_InitCtls(last -
        ''' 1) and every "nc &lt; last" bounds check depend on it. A new control must go before
        ''' last, or it will never be created, hidden or clickable.
        ''' </summary>
        LBLTITLE = 0                'uso per titolo
        LBLMSG1                     'uso per msg
        LBLRFRECDES                 'descrizione refrigerante recuperato col logo
        TXTRFREC                    'box refrigerante recuperato
        LBLRF                       'quantità
        LBLRFDES                    'descrizione colonna
        LBLRFUDM                    'descrizione unità di misura
        LBLMAXRECDES                'descrizione quantità max recuperabile
        LBLMAXREC                   'valore quantità max recuperabile
        LBLMAXRECUDM                'unità di misura quantità max recuperabile
        BTNESC                      'uso per bottone esc
        BTNOK                       'uso per bottone ok
        last
    End Enum
    ''' <summary>
    ''' Its Tick handler, tmrAnag_Tick, ends the procedure as a user abort by moving intSts to
    ''' LAYOUTFINALE.
    ''' </summary>
    Private WithEvents tmrTR As Timer
    ''' <summary>
    ''' Current state, kept at module level so it survives between calls. Mode 1 resets it to init,
    ''' mode 2 overwrites it with intParam, and both the message handlers and the loop states change
    ''' it. After done it holds -1, which matches no Case, so the loop returns at once until mode 1
    ''' is used again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' str and i are shared scratch variables. i is the loop counter for the phase-layout hide
    ''' loops, and CtlSetup declares its own local i that hides this one.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sngLimRef As Single
    Private sng As Single
    Private Enum STS
        ''' <summary>
        ''' States in the order the loop normally visits them: init → LAYOUT → STARTPROCEDURE →
        ''' RUNPROCEDURE → WAITPHASE. From WAITPHASE the message handlers jump into one of the
        ''' *_WAITUSER states, and a click sends the state back to WAITPHASE. PROCEDURECOMPLETE or
        ''' the timer leads to LAYOUTFINALE → WAITFINALE → done.
        ''' </summary>
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        INPUT_WAITUSER          'msg di input (non utilizzato)
        EWID_WAITUSER           'msg errore/warning/info (utilizzati info)
        EWID_WAITUSER_INPUT     'msg errore/warning/info con richiesta input (utilizzato info tipo "premere OK per continuare"
        GAS_IDENTIFY_WAITUSER   'msg errore/warning/info prcedura RECUPERA (utilizzato info tipo "premere OK per continuare"
        GAS_IDENTIFY_WAITUSER_PRINT  'msg errore/warning/info prcedura RECUPERA con stampa (utilizzato info tipo "premere OK per continuare"
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' intMode chooses how the call is read. With mode 1, intSts is reset. With mode 2, intParam is
    ''' the new state. With mode 3, intParam is the clicked CTL index and becomes nc. With mode 4,
    ''' intParam is an IOMSG and intOption its payload np. The default mode 0 only refreshes the
    ''' pressure labels and runs the current state once. More than one of these can apply only
    ''' through these branches, since each call sets just the locals its mode names.
    ''' </summary>
    Public Sub wTankRefill_Automa(Optional ByVal intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        ' Static, so it keeps the last state seen by the loop across calls. The loop copies intSts
        ' into it, and done resets it to -2.
        Static ly As Integer = -2
        Dim fine As Boolean
        Dim id As modIo.FSID
        ' -1 stands for "no message". The message blocks below are skipped unless mode 4 supplied
        ' an IOMSG.
        Dim nw As modIo.IOMSG = -1
        Dim nb As Integer = -1
        Dim gas As Integer
        Dim intPosMax As Integer
        Dim strNext As String
        Dim temperature As Single
        Dim fCalibration As modIo.IOSETUPVAL
        Dim s As String
        '----------------------------
        Dim sngValueVDA As Single
        Dim tempValue As Single
        Dim intPosVDA As Integer
        Dim sngValueVDA05 As Single
        '-------------------------------
        Dim pag As modApp.PAG = modApp.PAG.init
        ' nc = -1 means no click. The waiting states test "nc > -1 And nc < last", so a click
        ' index outside 0..11 is ignored.
        Dim nc As Integer = -1
        Dim np As Integer = -1

        ' The mode tests are independent Ifs rather than a Select, so each one only looks at
        ' intMode and the parameters it names.
        If intMode = 1 Then
            intSts = 0
        End If
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then
            nc = intParam
        End If
        ' In mode 4, intParam is converted to the message kind and intOption carries its payload.
        ' For error and warning messages, the payload is split further below.
        If intMode = 4 Then nw = CType(intParam, modIo.IOMSG)       '2010_06_17 (4)
        If intMode = 4 Then np = intOption                          '2010_06_17 (intOption)


        ' Runs on every call regardless of mode, so the separator, low-pressure and tank pressure
        ' readouts stay current while the screen is idle. -999999 is passed to Io_strConvert
        ' unchanged.
        fMain.lblDbg.Text = "Sep=" & modIo.Io_strConvert(modIo.ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & modIo.Io_strConvert(modIo.ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & modIo.Io_strConvert(modIo.ADCVAL.P3_BOMBOLA, -999999, False)

        ' FASE_START carries the new phase id in np. The block resets the progress bar and debug
        ' labels, reports the phase for remote assistance, and then lays out the page for that
        ' phase.
        If nw = modIo.IOMSG.FASE_START Then

            id = CType(np, modIo.FSID)
            modApp.app_GetProcPhase_RemoteAssistance(id)

            'avvio decrescente
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            modIo.io_DebugString("       *app PHA: " & id.ToString, False)
            ' Fetches the current text from the I/O layer into gstrMsgFromDll and shows it in the
            ' debug label before the debug values are replaced with ellipses.
            modIo.io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            ' Each named phase hides every CTL control and then shows only the title plus what
            ' that phase needs. The gas-identify and hose-clear phases also force WAITPHASE, so a
            ' pending wait-user state from the previous phase is dropped.
            Select Case id
                Case modIo.FSID.TREFILL_TEST_PRESSURE
                    app_PageSign("TR1")
                    'nascondo tutto il contenuto
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                Case modIo.FSID.TREFILL_RUN
                    app_PageSign("TR2")
                    'nascondo tutto il contenuto
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola in corso e recupero refrigerante
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = lng_Gets(IDS.Riempimento_bombola_in_corso)
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True
                    'visualizzo valore refrigerante recuperato
                    gCtl.Ctl(CInt(CTL.LBLRFDES)).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    ' Moves the unit label up next to the LBLRF value, because CtlSetup places it
                    ' at 168, under the text box row.
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Top = 148
                    gCtl.Ctl(CInt(CTL.LBLRF)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLRFDES)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Visible = True

                Case modIo.FSID.TREFILL_CLEARING
                    app_PageSign("TR3")
                    'nascondo tutto il contenuto
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola e recupero refrigerante
                    'in corso
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = lng_Gets(IDS.Pulizia_tubi_DOT) & lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True
                    'visualizzo valore refrigerante recuperato
                    gCtl.Ctl(CInt(CTL.LBLRFDES)).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Top = 148
                    gCtl.Ctl(CInt(CTL.LBLRF)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLRFDES)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLRFUDM)).ctl.Visible = True

                Case modIo.FSID.RECUPERO_IDENTIFY_GAS
                    app_PageSign("R07")
                    ' Setting WAITPHASE here abandons any pending user answer, so a click arriving
                    ' after this phase starts is not sent back as AD_USER.
                    intSts = STS.WAITPHASE
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola 
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    'Gas Analyser
                    'Attendere
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Attendere)
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True
                Case modIo.FSID.RECUPERO_IDENTIFY_GAS_CLEAR_HOSES
                    app_PageSign("R07")
                    intSts = STS.WAITPHASE
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola 
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    'Pulizia Tubi DOT
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = lng_Gets(IDS.Pulizia_tubi_DOT) & lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True
                Case modIo.FSID.CARICA_HOSE_CLEAR
                    app_PageSign("C10")
                    intSts = STS.WAITPHASE
                    For i = 0 To CType(CTL.last, Integer) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    'Riempimento bombola 
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    'Pulizia Tubi DOT
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True

                Case Else
                    ' An unknown phase gets a page sign made from its number padded with "?" to
                    ' three characters and prefixed with "?". For example, id 7 gives "?7??" and
                    ' id 42 gives "?42?". Unlike the named cases, the earlier controls are not
                    ' hidden first, and the message line shows the enum name of the id.
                    str = "?" & CInt(id).ToString.PadRight(3, "?"c)
                    app_PageSign(str)
                    'Riempimento bombola 
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Riempimento_bombola)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Text = id.ToString
                    gCtl.Ctl(CInt(CTL.LBLMSG1)).ctl.Visible = True
            End Select
        End If

        ' INTERVALTIME starts a countdown. np is the total, which is kept as text in gstrTTime for
        ' the "n/total" label and used as the maximum when the progress bar is set up.
        If nw = modIo.IOMSG.INTERVALTIME Then
            gstrTTime = CStr(np) 'valore originale
            fMain.lblDbg2.Text = gstrTTime
            'avvio timer countdown
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, np)
        End If

        ' Each ORARIO1SEC tick updates the label, for example np 12 with gstrTTime "60" shows
        ' "12/60". The bar is refreshed only while it is visible, so ticks arriving after it is
        ' closed change nothing.
        If nw = modIo.IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(np) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, np, 100)
            End If
        End If


        ' Repaints the separator pressure only when gauAdc(5).s differs from the last painted
        ' value. CtlSetup and done set the stored value to -9999, which makes the first comparison
        ' differ and forces a paint.
        If gblnViewSeparator Then
            If gsngPressureSeparatorPrec <> modIo.gauAdc(5).s Then
                gsngPressureSeparatorPrec = modIo.gauAdc(5).s
                s = app_ValVideo(DIMENSION.PRESSIONE, modIo.gauAdc(5).s, False, -1, 0, -1)
                app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, s, -1)
            End If
        End If

        ' The refilled amount comes from gauDat(0).s. The same source is read again by
        ' LAYOUTFINALE for the completion box.
        If nw = modIo.IOMSG.DATVALUECHANGED Then
            gsngRefrigeranteRefillato = modIo.gauDat(0).s
            str = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRefillato, False, -1, 0, -1)
            gCtl.Ctl(CInt(CTL.LBLRF)).ctl.Text = str
        End If
        ' np 0 or 1 ends normally. np of 2 or more, when the user did not abort, is recorded as a
        ' procedure abort with np as its id, and LAYOUTFINALE later shows it through
        ' ShowMessageError.
        If nw = modIo.IOMSG.PROCEDURECOMPLETE Then
            'abort condition: non è abort manuale
            If np >= 2 AndAlso gblnAbortUser = False Then
                gblnAbortProc = True        'x facilitare controlli
                gblnAbortProcId = np        '2010_10_02
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' For errors and warnings, np packs button flags in its high 16 bits and the message code
        ' in its low 16 bits. For example, np = &H3008C gives nb = &H30000, which shows both ESC
        ' (&H20000) and OK (&H10000), and leaves code &H8C = 140. The flags are applied even when
        ' the code has no Case below.
        If nw = modIo.IOMSG._ERROR Or nw = modIo.IOMSG._WARNING Then
            nb = np And &HFFFF0000
            np = np And &HFFFF
            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = CBool(nb And &H20000)
            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = CBool(nb And &H10000)
        End If

        ' Each code builds its box from localized lines joined with vbLf and picks the wait state
        ' that decides how the answer is handled. EWID_WAITUSER answers on any in-range click.
        ' GAS_IDENTIFY_WAITUSER answers only visible buttons and clears gstrMsgProcedure.
        ' WAITPHASE expects no answer.
        Select Case nw
            Case modIo.IOMSG._ERROR
                Select Case np
                    Case 66 'ERR_ALARM_MAX_PRESS: wrn_alarm_max_press
                        'Riempimento bombola e Connect full tank source hose and to re-start procedure –press OK to continue/press press ESC to abort
                        str = lng_Gets(IDS.Riempimento_bombola) & vbLf & _
                        lng_Gets(IDS.Sorgente_serbatoio_vuoto) & vbLf & _
                        lng_Gets(IDS.Connect_full_tank) & vbLf & _
                        lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        ' Shown as an alarm box, unlike the info boxes used for warnings. OK or
                        ' ESC is returned as AD_USER 1 or 2 through EWID_WAITUSER.
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                        'caso di errore 
                        '    se gas indentify : ritentare
                        'altrimenti uscire
                    Case 162
                        ' The "not enough refrigerant for the analysis" error uses the same alarm
                        ' box and waiting state as code 66.
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Not_enough_refrigerant_for_the_analysis) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                End Select
            Case modIo.IOMSG._WARNING
                Select Case np
                    ' Warning 113 asks the user to connect the source tank to the fill hose. OK
                    ' continues and ESC exits through EWID_WAITUSER.
                    Case 113
                        'Riempimento bombola and connect source tank to fill hose and press ok to continue, cancel to exit
                        'wrn_link_tank_to_hose
                        str = lng_Gets(IDS.Riempimento_bombola) & vbLf & _
                            lng_Gets(IDS.Connect_source_tank_to_fill_hose) & vbLf & _
                            lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case 115
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Connect_identifier_sample_hose_to_source_tank_fitting) & vbLf & _
                        lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case 136
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                         lng_Gets(IDS.Open_valves_on_identifier_sample_hose) & vbLf & _
                        lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case 114
                        ' Code 114 asks for the fill amount. The stored fTankFillAmount is read
                        ' into temperature, which here only holds that amount, and negative values
                        ' are clamped to 0. It is shown in a numeric input box formatted "00.000",
                        ' so 2.5 appears as "02.500". EWID_WAITUSER_INPUT then validates the typed
                        ' value when OK is pressed.
                        modIo.io_GetData(modIo.TYPEDATA.VALUE, modIo.IOSETUPVAL.fTankFillAmount, temperature, intPosMax)   ''2010_03_09
                        If temperature < 0 Then temperature = 0
                        ' gblnRefrigerantType chooses which source-tank connection hint goes on
                        ' the second line of the prompt.
                        If gblnRefrigerantType = True Then
                            strNext = lng_Gets(IDS.Connect_low_side_hose_to_source_tank)
                        Else
                            strNext = lng_Gets(IDS.Connect_low_side_hose_to_R134a_source_tank)
                        End If


                        str = lng_Gets(IDS.Fill_Amount) & " (" & app_GetsUdm(DIMENSION.PESOK05) & "):" & vbLf & _
                        strNext & vbLf & _
                        lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)

                        app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 6, False, "00.000")
                        txtMobInput.Text = Format(CSng(app_ValVideo(DIMENSION.PESOK, temperature, False, -1, 0, -1)), "00.000")

                        'attende risposta che torna con numri "1" oppure ESC per interrutere
                        intSts = STS.EWID_WAITUSER_INPUT

                    Case 67
                        str = lng_Gets(IDS.Riempimento_bombola) & vbLf & _
                            lng_Gets(IDS.Close_LS_coupler_valve_and_remove_LS_hose_from_source_tank) & vbLf & _
                            lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    ' Codes 124 and 125 only close the open box and return to WAITPHASE. No answer
                    ' is sent to AD_USER.
                    Case 124
                        'elimino MsgBox in attesa risposta
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 125
                        'elimino MsgBox in attesa risposta
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 126
                        'azzoro titolo multifunzione
                        'msg errore multifunzione
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Warm_Up_ELLIPSIS)
                        ' Progress notices such as warm-up, calibration and identify-in-progress
                        ' open an info box but go to WAITPHASE, so no click answers them. The box
                        ' stays until a later message closes or replaces it.
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE

                    Case 127
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Errore_connessione) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Codes 127 to 130 report analyser faults. GAS_IDENTIFY_WAITUSER sends the
                        ' answer only if the clicked button is visible, and the buttons shown
                        ' follow the flags in nb.
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 128
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                       lng_Gets(IDS.Errore_comunicazione_Analysis_Gas) & vbLf & _
                       lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 129
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Dati_errati) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 130
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Wrong_test_number) & vbLf & _
                    lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 123
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Turn_unit_off_remove_shroud_Sostituire_Identifier_filter_and_identifier_sample_hose_assembly) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 122
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Sostituire_Identifier_filter_and_identifier_sample_hose_assembly) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 131
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Calibration_in_progress_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 132
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 133
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 134
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Repeating_Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 135
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & _
                        lng_Gets(IDS.Last_Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE
                    Case 138
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Close_valve_on_identifier_sample_hose) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 137

                        'SAE value display to user—coupler states relative to user valve setting
                        s = "0 %"
                        ' Code 137 shows only the two localized lines. The s assigned just above
                        ' is not part of the message.
                        str = lng_Gets(IDS.Refrigerante) & vbLf & _
                        lng_Gets(IDS.purity_accettable)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    ' Code 139 offers retry or exit. OK is sent as AD_USER 1 and ESC as 2 by
                    ' GAS_IDENTIFY_WAITUSER.
                    Case 139 'wrn_analyzer_not_ok
                        'Recover any contaminated refrigerant from tank, system and hoses
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & _
                        lng_Gets(IDS.Recover_contaminated_refrigerant_from_system_and_hoses) & vbLf & _
                        lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 140 'wrn_analyzer_error_1
                        str = lng_Gets(IDS.Analyzer_error_1) & vbLf & _
                        lng_Gets(IDS.unstable_output) & vbLf & _
                        lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 141 'wrn_analyzer_error_2
                        str = lng_Gets(IDS.Analyzer_error_2) & vbLf & _
                        lng_Gets(IDS.high_output) & vbLf & _
                        lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 142 'wrn_analyzer_error_3
                        str = lng_Gets(IDS.Analyzer_error_3) & vbLf & _
                        lng_Gets(IDS.Air_calibration_low) & vbLf & _
                        lng_Gets(IDS.Check_ventilation) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 143 'wrn_analyzer_error_4
                        str = lng_Gets(IDS.Analyzer_error_4) & vbLf & _
                        lng_Gets(IDS.Identifier_out_of_temperature_range) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 209 'wrn_pause
                        str = lng_Gets(IDS.Pausa_Recupero)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 68 'ERR_NOT_ENOUGH_PRESS_TO_FILL: wrn_not_enough_press_to_fill
                        'MsgBox: Insufficient pressure for tank fill - check tank and 
                        'connections to ACservice station. press ok to continue, cancel to exit
                        str = lng_Gets(IDS.Insufficient_pressure_for_tank_fill) & vbLf & _
                        lng_Gets(IDS.Controllare_collegamenti) & vbLf & _
                        lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case 116 'WARN_LEVEL_FILL: wrn_level_fill
                        '---wrn_level_fill #118 - presso su OK per terminare - ESC per uscire
                        'MsgBox: Tank fill level reached—press ok to end fill. ESC to end fill.
                        str = lng_Gets(IDS.Valore_livello_bombola_OK) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        '---attende risposta che torna con numri "1" o "2   
                        blnExitWithoutFinalMsg = True   'se premuto escon esce senza avvisi
                        intSts = STS.EWID_WAITUSER '2010_10_26
                    Case 145
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & _
                        lng_Gets(IDS.Verify_Refrigerant_Identifier_correct_working) & vbLf & _
                        lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        ' A failed purity test here marks the identifier as not tested for the
                        ' later code-158 message and printout.
                        blnAnalyzerTest2 = False
                    Case 147 'wrn_disconnect_AC_service_station_and_drain_service_hoses
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Disconnect_AC_service_station_from_source_tank) & vbLf & _
                        lng_Gets(IDS.Drain_service_hoses) & vbLf & _
                        lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 148 'wrn_disconnect_analyzer
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Disconnect_analyzer_from_source_tank) & vbLf & _
                        lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 153 'wrn_make_sure_source_tank_contains_1234YF_refrigerant
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Make_sure_source_tank_contains_1234YF_refrigerant) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 154 'wrn_connect_tank_that_contains_1234YF_refrigerant
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Connect_tank_that_contains_1234YF_test_refrigerant) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 151 'wrn_drain_service_hoses
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Drain_service_hoses) & vbLf & _
                        lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 35
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf & _
                             lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Besides the box, code 35 sounds the disconnect-hoses beep and reports
                        ' the step to remote assistance.
                        modIo.io_DisconnectHosesBeep()
                        modApp.app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)

                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 146 'wrn_identify_data_error
                        'Refrigerant Identifier Error -refrigerant identifier not working in 1234yf,
                        'contact equipment manufacturer service –press ok to end 
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Refrigerant_Identifier_not_working_correctly) & vbLf & _
                        lng_Gets(IDS.Please_contact_equipment_manufacturer_service) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_terminare) ' Idendifier not tested
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 149
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Disconnect_AC_service_station_from_source_tank) & vbLf & _
                        lng_Gets(IDS.Drain_service_hoses) & vbLf & _
                        lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 150 'wrn_disconnect_analyzer_and_remove_source_tank
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Disconnect_analyzer) & vbLf & _
                        lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 155 'wrn_make_sure_Refrigerant_Identifier_is_ok
                        'Refrigerant Identifier is ok—close  tank valve—press ok to continue
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Refrigerant_Identifier_is_ok) & vbLf & _
                        lng_Gets(IDS.Close_tank_valve) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        ' Codes 155 and 156 record that the identifier passed its check. Code 158
                        ' and Stampa read this flag.
                        blnAnalyzerTest2 = True

                    Case 156 'wrn_refrigerant_is_pure
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Refrigerant_Identifier_is_ok) & vbLf & _
                        lng_Gets(IDS.Close_tank_valve) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        blnAnalyzerTest2 = True
                    Case 158 'wrn_analyzer_not_ok
                        ' Code 158 builds the final "refrigerant tested three times, filling not
                        ' OK" message. Its first line depends on blnAnalyzerTest2, and
                        ' GAS_IDENTIFY_WAITUSER_PRINT gives OK the meaning "print" and ESC the
                        ' meaning "skip".
                        If blnAnalyzerTest2 = True Then
                            str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Identifier_Tested)
                        Else
                            str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Identifier_Not_Tested)
                        End If

                        'Refrigerante testato 3 volte - Riempimento non OK - ESC per uscire or refrigerant tested 3 times
                        str = str & vbLf & _
                        lng_Gets(IDS.Refrigerant_tested_three_times) & vbLf & _
                        lng_Gets(IDS.Filling_Refrigerant_Not_Ok) & vbLf & _
                        lng_Gets(IDS.Premere_Ok_per_stampare) & vbLf & _
                        lng_Gets(IDS.Press_ESC_to_Skip)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER_PRINT             '2016_03_28
                    Case 159
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Connect_identifier_sample_hose_to_source_tank_fitting) & vbLf & _
                        lng_Gets(IDS.Make_sure_source_tank_contains_1234YF_refrigerant) & vbLf & _
                        lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 160
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Check_refrigerant_identifier_coupler_is_open) & vbLf & _
                        lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 161   'wrn_verify_refrigerant_identifier_connected_to_source_tank_press_ok_to_continue
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & _
                        lng_Gets(IDS.Verify_source_tank_contains_1234YF_refrigerant) & vbLf & _
                        lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                    Case 144 'WARN_ANALYZER_NOT_OK: wrn_analyzer_not_ok
                        str = lng_Gets(IDS.Attention) & vbLf & _
                        lng_Gets(IDS.Refrigerant_contaminated)
                        ' Unlike the other warnings, code 144 passes 5000 to app_MsgBox instead of
                        ' -1. It answers AD_USER 1 immediately and returns to WAITPHASE, so the
                        ' user is never asked.
                        app_MsgBox(True, MSGBOXTYP.INFO, str, 5000, False, "")
                        modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                        intSts = STS.WAITPHASE
                End Select
        End Select

        ' A state that sets fine = True lets the loop run the next state within the same call, as
        ' in init → LAYOUT → STARTPROCEDURE. Any state that leaves fine False ends the call at the
        ' check below. nc is cleared after the first pass, so a click is handled by at most one
        ' state.
        Do

            fine = False
            ' Lets pending window messages run before each state, so the screen repaints between
            ' chained states in a single call.
            Application.DoEvents()

            If intSts <> ly Then
                ly = intSts
            End If
            Select Case intSts

                ' Removes the previous page's controls from fMain before LAYOUT creates this
                ' page's controls.
                Case STS.init
                    'elimina controlli currenti in form attivo
                    app_TogliControlli(fMain, False)
                    fine = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    ' Builds and registers the controls, then clears gblnOnChangePag and the exit
                    ' flag for this run.
                    CtlSetup()
                    gblnOnChangePag = False
                    blnExitWithoutFinalMsg = False
                    fine = True
                    intSts = STS.STARTPROCEDURE
                ' The state moves to RUNPROCEDURE and the tank-refill procedure is started. fine
                ' stays False, so the call returns and progress comes from later mode-4 messages.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    'imposta lo start della procedura
                    modIo.io_GoProcedure(modIo.IOPROC.TANKREFILL, 0)
                Case STS.RUNPROCEDURE
                    ' Only a PROCEDURESTART message in the same call moves on. It also zeroes the
                    ' refilled total, so nothing from a previous run is shown.
                    If nw = modIo.IOMSG.PROCEDURESTART Then
                        gsngRefrigeranteRefillato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE
                    'nop
                Case STS.EWID_WAITUSER_INPUT
                    'attende risposta che torna con numri "1" oppure ESC per interrutere
                    'risponde alla dll alLL'avvio del timer di attesa
                    If nc > -1 And nc < CInt(CTL.last) Then
                        ' BTNOK validates the typed fill amount and BTNESC cancels. Any other
                        ' in-range click leaves the state unchanged, so the input box stays open.
                        Select Case nc
                            Case CInt(CTL.BTNOK)
                                'modifica valore del db5
                                'db5_28_Capienza_bombola_della_macchina
                                'attende dati inseriti
                                s = txtMobInput.Text
                                ' Non-numeric text is handled in the Else branch as a cancel
                                ' (AD_USER 2). Numeric text is converted with CSng and checked
                                ' against a limit.
                                If app_IsNumericString(s) Then
                                    temperature = CSng(s)   'lettura input
                                    ' gblnSAE selects which setup value, fAdjustFill or
                                    ' fAdjustFill_VDA, supplies the upper limit read into
                                    ' sngValueVDA.
                                    If gblnSAE Then
                                        fCalibration = modIo.IOSETUPVAL.fAdjustFill
                                    Else
                                        fCalibration = modIo.IOSETUPVAL.fAdjustFill_VDA
                                    End If
                                    modIo.io_GetData(0, fCalibration, sngValueVDA, gas)

                                    '2014_05_14
                                    tempValue = 0
                                    ' With EN metrics, the typed weight is converted from EN to EU
                                    ' units before the comparison, so it matches the limit's
                                    ' units. With any other metric, the typed value is used
                                    ' unchanged.
                                    If gidMetrica = modApp.GMETRICA.EN Then
                                        tempValue = app_ValConvert(temperature, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)
                                    Else
                                        tempValue = temperature
                                    End If

                                    '2014_06_02: modificato da (temperature>valueVDA) perche resettava 
                                    If tempValue > sngValueVDA Then
                                        'reinput
                                        'devo reinserire i dati: aggiorno i dati da visualizzare
                                        modIo.io_GetData(modIo.TYPEDATA.VALUE, modIo.IOSETUPVAL.fTankFillAmount, sngValueVDA05, intPosVDA)
                                        ' Over the limit, the box is refilled with the stored
                                        ' fTankFillAmount and the state stays EWID_WAITUSER_INPUT,
                                        ' so the user must type a new value. Nothing is sent to
                                        ' AD_USER.
                                        tempValue = sngValueVDA05
                                        txtMobInput.Text = Format(CSng(app_ValVideo(DIMENSION.PESOK, tempValue, False, -1, 0, -1)), "00.000")
                                        intSts = STS.EWID_WAITUSER_INPUT
                                    Else
                                        'ok
                                        'rimuovo InputBox
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                        'elaborazione
                                        modIo.io_SetData(modIo.TYPEDATA.VALUE, modIo.IOSETUPVAL.fTankFillAmount, tempValue, gas)
                                        ' The accepted amount is stored through io_SetData. It is
                                        ' also written with two decimals to R1234YF_values.ini
                                        ' under the enum member name as the key, so 3.14159 is
                                        ' saved as "3.14". AD_USER 1 then lets the procedure
                                        ' continue.
                                        s = String.Format("{0:F2}", tempValue)
                                        io_IniWriteValueString("R1234YF_values.ini", Nothing, modIo.IOSETUPVAL.fTankFillAmount.ToString, s)
                                        modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE
                                    End If
                                Else
                                    'error break procedure
                                    'rimuovo InputBox
                                    app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                    ' Non-numeric input is treated like ESC: the box closes and
                                    ' AD_USER 2 is sent.
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                End If
                            Case CInt(CTL.BTNESC)
                                'rimuovo InputBox
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                'ESC
                                modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                                intSts = STS.WAITPHASE
                        End Select
                    End If

                ' Any click in range returns the state to WAITPHASE, but OK or ESC is sent as
                ' AD_USER 1 or 2 only when the clicked control is visible. A click on a hidden
                ' control therefore ends the wait without answering.
                Case STS.EWID_WAITUSER
                    'attende risposta che torna con numri "1" oppure "2"      2009_07_14
                    'risponde alla dll
                    If nc > -1 And nc < CInt(CTL.last) Then
                        ' Both buttons are hidden before answering, so a second click cannot send
                        ' another value while the I/O layer processes this one.
                        If gCtl.Ctl(nc).ctl.Visible Then
                            'rimuovo MsgBox
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                            'disattivo i bottoni
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            Select Case nc
                                Case CInt(CTL.BTNOK)
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                Case CInt(CTL.BTNESC)
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End Select


                        End If
                        '
                        intSts = STS.WAITPHASE
                    End If
                Case STS.GAS_IDENTIFY_WAITUSER
                    ' Unlike EWID_WAITUSER, the state changes only when a visible control is
                    ' clicked. A click on a hidden control leaves the box waiting.
                    If nc > -1 And nc < CInt(CTL.last) Then

                        If gCtl.Ctl(nc).ctl.Visible Then
                            'rimuovo MsgBox
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                            'disattivo i bottoni
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            Select Case nc
                                Case CInt(CTL.BTNESC)
                                    intSts = STS.WAITPHASE
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                                Case CInt(CTL.BTNOK)
                                    intSts = STS.WAITPHASE
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                            End Select

                            ' Clears gstrMsgProcedure after any visible click, including clicks on
                            ' controls other than OK and ESC.
                            gstrMsgProcedure = ""
                        End If
                    End If
                Case STS.GAS_IDENTIFY_WAITUSER_PRINT    '2016_03_28
                    If nc > -1 And nc < CInt(CTL.last) Then

                        ' Both outcomes answer AD_USER 1: ESC skips the printout, and OK prints
                        ' and then continues.
                        If gCtl.Ctl(nc).ctl.Visible Then
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            'rimuovo MsgBox
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Select Case nc
                                Case CInt(CTL.BTNESC)   '2016_03_28 era OK
                                    intSts = STS.WAITPHASE
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)    '2016_03_28 era 2
                                Case CInt(CTL.BTNOK)
                                    ' OK disables the buttons and runs DoEvents so the change is
                                    ' painted, then prints with Stampa, re-enables the buttons and
                                    ' answers. Any click arriving during printing is thus not
                                    ' processed as a button press.
                                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = False
                                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = False
                                    Application.DoEvents()
                                    intSts = STS.WAITPHASE
                                    Stampa()

                                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = True
                                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = True
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                            End Select
                        End If
                    End If

                ' Moves to WAITFINALE first and shows ESC, then closes any input box left open by
                ' code 114 before the end message.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")

                    ' An abort by the user or the procedure shows the abort message with
                    ' gblnAbortProcId and gblnAbortUser converted to an integer. With no abort,
                    ' the completion box with the refilled amount is shown, or, if code 116 set
                    ' the exit flag, the screen closes at once.
                    If gblnAbortUser Or gblnAbortProc Then
                        'alarm per abort procedura
                        modIo.ShowMessageError(gblnAbortProcId, CInt(gblnAbortUser), IDS.Procedura_annullata)
                    Else
                        If blnExitWithoutFinalMsg = False Then
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            ' The completion box reads the amount from gauDat(0).s, the same
                            ' source as the live LBLRF label, formatted with the PESOK05 unit.
                            str = lng_Gets(IDS.Riempimento_bombola_completato) & vbLf & app_ValVideo(DIMENSION.PESOK05, modIo.gauDat(0).s, False, -1, 0, -1) & " " & app_GetsUdm(DIMENSION.PESOK05) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                            app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        Else
                            ' Skips the final box. fine = True lets the loop reach done in the
                            ' same call.
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            fine = True
                            intSts = STS.done
                            ' The page to open next is taken from app_GotoPag(gPagp) and passed to
                            ' app_StartPag by done.
                            pag = CType(app_GotoPag(gPagp), PAG)
                        End If
                    End If
                Case STS.WAITFINALE
                    If nc > -1 And nc < CInt(CTL.last) Then

                        ' Only a visible control closes the end screen. After an abort that is
                        ' ESC, shown by LAYOUTFINALE. After a normal end it is OK.
                        If gCtl.Ctl(nc).ctl.Visible Then
                            'rimuovo MsgBox
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            'disattivo i bottoni
                            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False

                            fine = True
                            intSts = STS.done
                            pag = CType(app_GotoPag(gPagp), PAG)
                        End If
                        '

                    End If

                ' Undoes what CtlSetup set up. The layout event is removed only under EN metrics,
                ' where it was added, the separator readout is reset and repainted, and the debug
                ' labels, box, input box and progress bar are hidden.
                Case STS.done


                    'deinizializza subdo stato macchina
                    If gidMetrica = GMETRICA.EN Then
                        ' Unregisters OnEvent_AppLayout under EN metrics, matching the
                        ' registration done in CtlSetup.
                        app_EventLayout(0, AddressOf OnEvent_AppLayout, False)
                    End If
                    If gblnViewSeparator Then
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...", -1)
                    End If
                    fine = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    '--- elimina eventuali impronte del tool
                    modIo.io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    ' intSts = -1 matches no state, so any further call does nothing in the loop
                    ' until mode 1 restarts at init. ly is reset to the same -2 it starts with.
                    intSts = -1
                    ly = -2
                    ' Starts the page chosen when the end screen was closed. fine was set False
                    ' above, so the loop exits after this call.
                    app_StartPag(gPag, -1, pag)
            End Select
            ' The only exit from the loop. A state that does not set fine ends the call here.
            If fine = False Then Exit Sub

            'NOTA: questo elimina eventi cliccati ma non serviti
            nc = -1

        Loop
    End Sub
    ''' <summary>
    ''' Creates the twelve CTL controls in order, sets their text and position, adds them to fMain
    ''' hidden, and registers the layout event and separator readout. The FASE_START handler later
    ''' decides which controls become visible.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        ' app_InitCtls receives the highest index, last - 1 = 11, so gCtl.Ctl holds entries 0 to
        ' 11 for the lookups below.
        app_InitCtls(CInt(CTL.last) - 1)

        'Riempimento bombola
        i = CInt(CTL.LBLTITLE)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Riempimento_bombola)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'title

        'INFORMAZIONI OPERAZIONE
        i = CInt(CTL.LBLMSG1)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 80, -1, 48, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        '---------------------------------------------------------------------------------

        'Quantità massima recuperabile
        i = CInt(CTL.LBLMAXRECDES)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Quantita_max_recuperabile)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 60, 78, 200, 20, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)   'lbl descrizione

        'valore max da recuperare
        i = CInt(CTL.LBLMAXREC)
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 140, 100, 70, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'lbl quantità

        'udm
        i = CInt(CTL.LBLMAXRECUDM)
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 220, 108, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'udm

        '---------------------------------------------------------------------------------

        'Quantità da recuperare
        i = CInt(CTL.LBLRFRECDES)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Quantita_da_recuperare)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 60, 138, 200, 20, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)   'lbl descrizione
        'quantità da recuperare effettuata
        'textbox valore refrigerante
        i = CInt(CTL.TXTRFREC)
        ' Initial text is "0000" for EU metrics and "000" otherwise.
        gCtl.Ctl(i).Text = CStr(IIf(gidMetrica = GMETRICA.EU, "0000", "000"))
        ' With SAE, the text box is 70 wide with mask "0.000". Otherwise it is 65 wide with no
        ' mask. Both are numeric-only clsEditMobile controls.
        If gblnSAE Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 140, 160, 70, -1, BTNHORMAP.last, CODCOLOR.BLACK, 5, "0.000", ContentAlignment.TopRight)
            CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True     'hh-405
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 140, 160, 65, -1, BTNHORMAP.last, CODCOLOR.BLACK, 5, "", ContentAlignment.TopRight)
            CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        End If

        '---------------------------------------------------------------------------------

        'lbl "fisso" Refrigerante
        i = CInt(CTL.LBLRFDES)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 10, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'lbl
        ' The description label gets a bold 10-point font in gstrFontUsed, replacing the font
        ' applied by app_LayoutAndSetCtl.
        gCtl.Ctl(i).ctl.Font = New Font(gstrFontUsed, 10, FontStyle.Bold)

        'lbl valule refrigerante
        i = CInt(CTL.LBLRF)
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 130, 140, 70, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight) 'lbl
        'lbl unità di misura
        If gblnSAE Then
            ' The unit label shows PESOK with SAE and PESO otherwise. The FASE_START handler for
            ' the run and clearing phases overwrites it with PESOK in either case.
            i = CInt(CTL.LBLRFUDM)
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        Else
            i = CInt(CTL.LBLRFUDM)
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESO)
        End If
        ' i holds LBLRFUDM from either branch, so this single call positions that label.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 220, 168, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'udm


        i = CInt(CTL.BTNESC)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        ' Buttons get -1 for position and size and are placed by their BTNHORMAP slot, ESC or OK.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)   'START

        'bottoni
        '-------
        'ok
        i = CInt(CTL.BTNOK)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)  'btn OK

        ' Layout is suspended while all controls are added, so the form arranges them once. Each
        ' control is added hidden, and the phase handlers choose what to show.
        fMain.SuspendLayout()

        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

        ' Under EN metrics, OnEvent_AppLayout is registered to repaint the separator when pressure
        ' units change. The done state unregisters it under the same condition.
        If gidMetrica = GMETRICA.EN Then
            app_EventLayout(0, AddressOf OnEvent_AppLayout, True)
        End If
        If gblnViewSeparator Then
            ' -9999 makes the first comparison in the automa differ from the real reading, so the
            ' separator is painted with the live value on the first call. "..." is shown until
            ' then.
            gsngPressureSeparatorPrec = -9999
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", -1)
        End If
    End Function
    ''' <summary>
    ''' Reacts only to EVNT.UDMPRESSIONI with param2 = 0, repainting the separator placeholder with
    ''' param1 passed as the last argument. param2 = 1 and every other event do nothing.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                    Case 1
                End Select
            Case Else
        End Select


    End Sub

    ''' <summary>
    ''' Builds the gas-identify failure report. It holds a header, the upper-cased title between two
    ''' prn_AddLine(128, "1") lines, the tested or not-tested line chosen by blnAnalyzerTest2, and
    ''' four result lines. It is printed, then one more line (128, "2") is added and printed
    ''' separately.
    ''' </summary>
    Private Sub Stampa()
        modStampa.prn_Intestazione(True, False)
        modStampa.prn_AddLine(128, "1")
        modStampa.prn_AddLine(8, lng_Gets(IDS.Gas_Identify).ToUpper)
        modStampa.prn_AddLine(128, "1")
        If blnAnalyzerTest2 = True Then
            modStampa.prn_AddLine(8, lng_Gets(IDS.Identifier_Tested))
        Else
            modStampa.prn_AddLine(8, lng_Gets(IDS.Identifier_Not_Tested))
        End If

        modStampa.prn_AddLine(8, lng_Gets(IDS.Refrigerant_tested_prn))
        modStampa.prn_AddLine(8, lng_Gets(IDS.three_times_prn))
        modStampa.prn_AddLine(8, lng_Gets(IDS.Filling_Refrigerant_prn))
        modStampa.prn_AddLine(8, lng_Gets(IDS.Not_Ok_prn))


        modStampa.prn_Print()
        modStampa.prn_AddLine(128, "2")
        modStampa.prn_Print()
    End Sub

    ''' <summary>
    ''' Stops the timer so it fires only once, re-enables the buttons and marks a user abort. It
    ''' only sets intSts to LAYOUTFINALE, so the end screen appears on the next call of
    ''' wTankRefill_Automa, where LAYOUTFINALE shows the abort message.
    ''' </summary>
    Private Sub tmrAnag_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTR.Tick
        tmrTR.Enabled = False
        gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Enabled = True
        gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Enabled = True
        Application.DoEvents()
        gblnAbortUser = True
        intSts = STS.LAYOUTFINALE
    End Sub
End Module
