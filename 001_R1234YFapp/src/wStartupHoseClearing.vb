''' <summary>
''' Drives the startup hose-clearing page as a state machine that is re-entered through one public
''' routine for every event. Callers reset it (mode 1), force a state (mode 2), pass a key index
''' (mode 3) or forward an IO message with its packed id (mode 4). The message handling updates
''' prompts, button visibility, progress and the target state, and then the state switch runs in the
''' same call. The machine builds the controls, starts IOPROC.STARTUPHOSECLEARING and then mostly
''' waits. Prompts raised by warning codes collect OK or ESC answers, which are returned through
''' io_SetValue(IOTODLL.AD_USER, ...). On completion it either shows an abort message or moves
''' straight to the page in gPagp, and the module-level blnAnalyzerTest2 flag links the warning
''' handling to the printed report.
''' </summary>
Module wStartupHoseClearing

    'Attributi locali---------------------------------------------------
    Dim intSts As STS '                       stato nella macchina a stati
    ''' <summary>
    ''' Shared text buffer: it holds the prompt built by each warning case and, for unknown phases,
    ''' the page sign.
    ''' </summary>
    Dim str As String
    ''' <summary>
    ''' Module-level loop index used by the phase handlers to hide controls; CtlSetup uses its own
    ''' local instead.
    ''' </summary>
    Dim i As Integer
    Dim sngFilterWeight As Single
    ''' <summary>
    ''' Set False by warning 145 and True by 155 or 156. It is read both by warning 158 and by
    ''' Stampa to choose between the Identifier_Tested and Identifier_Not_Tested texts, so the
    ''' screen and the printout use the same flag.
    ''' </summary>
    Dim blnAnalyzerTest2 As Boolean = False
    'Stati della macchina-------------------------------------------------------
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        EWID_WAITUSER
        GAS_IDENTIFY_WAITUSER
        GAS_IDENTIFY_WAITUSER_PRINT
        INPUT_USER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Indexes into gCtl.Ctl, which are also the key codes received in mode 3: LBLTITLE 0, LBLMSG1
    ''' 1, BTNESC 2, BTNOK 3. last is the count (4) and bounds every loop and key check.
    ''' </summary>
    Private Enum CTL As Integer 'controlli usati in questa Pag
        LBLTITLE = 0
        LBLMSG1
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Creates the four controls, lays them out, adds them to fMain hidden and then shows only the
    ''' title; the message label and buttons stay hidden until a phase or warning reveals them. It
    ''' is called from the LAYOUT state, after init has removed the previous page's controls.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim res As Integer
        Dim i As Integer

        Call app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Pulizia_tubi)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last)

        i = CTL.LBLMSG1
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 80, -1, 48, BTNHORMAP.last)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)


        ' Layout is suspended while the controls are added so the form is not re-laid out for each
        ' one; ResumeLayout(False) skips the immediate layout pass.
        Call fMain.SuspendLayout()

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

        Call fMain.ResumeLayout(False)

        Return res
    End Function


    ''' <summary>
    ''' Single entry point for every event of this page. intMode 1 resets to init, 2 sets the state
    ''' to intParam, 3 treats intParam as a key index, and 4 treats intParam as an IOMSG and
    ''' intOption as its packed id; 0 or any other value just runs the current state. Message
    ''' handling runs first and may change intSts, then the state switch runs, looping through
    ''' RESTART while a state asks for an immediate follow-up.
    ''' </summary>
    Public Sub wStartupHoseClearing_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Last state written to the debug log, kept between calls so a line is logged only when
        ' the state changes. It is reset to -2 in done so that the next run logs its first state.
        Static lw As Integer = -2
        Dim blnInterno As Boolean
        Dim ifs As FSID
        Dim intProcId As Integer
        Dim intCtg As Integer
        Dim intOpz As Integer
        Dim intKey As Integer
        Dim msg As IOMSG
        Dim strDeb As String
        Dim pagProx As PAG = PAG.init

        ' -1 means no key, no message and no id, so the checks below ignore any input this mode
        ' did not supply.
        intKey = -1
        msg = -1
        intProcId = -1
        intCtg = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then intKey = intParam
        If intMode = 4 Then
            msg = CType(intParam, IOMSG)
            intProcId = intOption
        End If

        ' Every call refreshes three debug labels with io_strConvert of the ADCVAL channels P2, P1
        ' and P3, passing -999999 as the second argument.
        strDeb = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblDbg.Text = strDeb
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA, -999999)

        ' Logs every received message except the ORARIO1SEC tick.
        If msg > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then io_DebugString("     !app MSG: " & msg.ToString)
        'gestione milli sugli errori warning e fasi
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Or msg = IOMSG.FASE_START Then
            ' For errors, warnings and phase starts the id is packed: the low 16 bits are the
            ' code, bit 0x20000 shows ESC and bit 0x10000 shows OK. Example: 0x300CB (196811)
            ' gives intOpz 0x30000, so both buttons become visible, and code 0xCB (203). The
            ' literal &HFFFF0000 is the Integer -65536, so the And keeps exactly the upper 16
            ' bits.
            intOpz = intProcId And &HFFFF0000
            intProcId = intProcId And &HFFFF 'si strippa tutto premio!
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intOpz And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intOpz And &H10000) <> 0
        End If

        ' Maps each error or warning code to a prompt and a next state. Codes that expect an
        ' answer go to EWID_WAITUSER or GAS_IDENTIFY_WAITUSER, progress notices go to WAITPHASE,
        ' and unlisted codes leave the state unchanged. Phase, time and completion messages are
        ' handled after this Select.
        Select Case msg
            Case IOMSG._ERROR
                Select Case intProcId
                    ' Error 162 builds the same prompt as warning 152 and waits for OK or ESC.
                    Case 162
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & lng_Gets(IDS.Disconnect_analyzer_from_contamination_port) & vbLf & lng_Gets(IDS.Drain_service_hoses) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                End Select

            Case IOMSG._WARNING

                Select Case intProcId
                    ' Besides showing the prompt, 203 (like 35 below) sounds the disconnect-hoses
                    ' beep and forwards the DISCONNECT_HOSES remote-assistance message.
                    Case 203
                        str = lng_Gets(IDS.Pulizia_tubi) & vbLf & lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)
                        intSts = STS.EWID_WAITUSER
                    Case 204
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Connect_identifier_sample_hose_to_contamination_port) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 115
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Connect_identifier_sample_hose_to_source_tank_fitting) & vbLf & lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case 205
                        str = lng_Gets(IDS.Pulizia_tubi) & vbLf & lng_Gets(IDS.Disconnect_analyzer_from_contamination_port) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case 136
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Open_valves_on_identifier_sample_hose) & vbLf & lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER


                    ' 124 and 125 only close any open message box and keep waiting.
                    Case 124, 125
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                        intSts = STS.WAITPHASE

                    Case 126
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Warm_Up_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE

                    Case 127
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Errore_connessione) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 128
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Errore_comunicazione_Analysis_Gas) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 129
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Dati_errati) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 130
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Wrong_test_number) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 160
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Check_refrigerant_identifier_coupler_is_open) & vbLf & lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 123
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Turn_unit_off_remove_shroud_Sostituire_Identifier_filter_and_identifier_sample_hose_assembly) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 122
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Sostituire_Identifier_filter_and_identifier_sample_hose_assembly) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 131
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Calibration_in_progress_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE

                    Case 132
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 133
                        str = lng_Gets(IDS.Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE

                    Case 134
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Repeating_Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE

                    Case 135
                        str = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Last_Gas_Identify_ELLIPSIS)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE

                        'Gas Identify (Chk Valve) stop
                    Case 138
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Close_valve_on_identifier_sample_hose) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                        'Settaggio Allowance positivo
                    Case 137
                        strDeb = "0 %"
                        str = lng_Gets(IDS.Refrigerante) & vbLf & lng_Gets(IDS.purity_accettable)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 139
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & lng_Gets(IDS.Recover_contaminated_refrigerant_from_system_and_hoses) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 140
                        str = lng_Gets(IDS.Analyzer_error_1) & vbLf & lng_Gets(IDS.unstable_output) & vbLf & lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources) & vbLf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 141
                        str = lng_Gets(IDS.Analyzer_error_2) & vbLf & lng_Gets(IDS.high_output) & vbLf & lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources) & vbLf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 142
                        str = lng_Gets(IDS.Analyzer_error_3) & vbLf & lng_Gets(IDS.Air_calibration_low) & vbLf & lng_Gets(IDS.Check_ventilation) & vbLf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 143
                        str = lng_Gets(IDS.Analyzer_error_4) & vbLf & lng_Gets(IDS.Identifier_out_of_temperature_range) & vbLf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 209
                        str = lng_Gets(IDS.Pausa_Hose_Clear)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 145
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & lng_Gets(IDS.Verify_Refrigerant_Identifier_correct_working) & vbLf & lng_Gets(IDS.Press_ok_to_continue_Press_ESC_to_Abort)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        ' Clears the flag, so a later report says Identifier_Not_Tested unless 155
                        ' or 156 arrives afterwards.
                        blnAnalyzerTest2 = False

                    Case 147
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Disconnect_AC_service_station_from_source_tank) & vbLf & lng_Gets(IDS.Drain_service_hoses) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 148
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Disconnect_analyzer_from_source_tank) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 153
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Make_sure_source_tank_contains_1234YF_refrigerant) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 154
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Connect_tank_that_contains_1234YF_test_refrigerant) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 151
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & lng_Gets(IDS.Drain_service_hoses) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 152
                        str = lng_Gets(IDS.Purity_test_failed) & vbLf & lng_Gets(IDS.Disconnect_analyzer_from_contamination_port) & vbLf & lng_Gets(IDS.Drain_service_hoses) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 35
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 146
                        str = lng_Gets(IDS.Refrigerant_Identifier_not_working_correctly) & vbLf & lng_Gets(IDS.Please_contact_equipment_manufacturer_service) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER


                    Case 149
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Disconnect_AC_service_station_from_source_tank) & vbLf & lng_Gets(IDS.Drain_service_hoses) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 150
                        str = lng_Gets(IDS.Disconnect_analyzer) & vbLf & lng_Gets(IDS.Press_OK_when_operation_is_completed)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 155
                        str = lng_Gets(IDS.Refrigerant_Identifier_is_ok) & vbLf & lng_Gets(IDS.Close_tank_valve) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        ' 155 and 156 show the same prompt and both mark the identifier as tested
                        ' for 158 and Stampa.
                        blnAnalyzerTest2 = True

                    Case 156
                        str = lng_Gets(IDS.Refrigerant_Identifier_is_ok) & vbLf & lng_Gets(IDS.Close_tank_valve) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER
                        blnAnalyzerTest2 = True

                    Case 158
                        ' The first line depends on blnAnalyzerTest2. The prompt offers printing
                        ' (OK) or skipping (ESC), both handled by GAS_IDENTIFY_WAITUSER_PRINT.
                        If blnAnalyzerTest2 = True Then
                            str = lng_Gets(IDS.Identifier_Tested)
                        Else
                            str = lng_Gets(IDS.Identifier_Not_Tested)
                        End If

                        str = str & vbLf & lng_Gets(IDS.Refrigerant_tested_three_times) & vbLf & lng_Gets(IDS.Refrigerant_in_hoses_Not_Ok) & vbLf & lng_Gets(IDS.Premere_Ok_per_stampare) & vbLf & lng_Gets(IDS.Press_ESC_to_Skip)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER_PRINT

                    Case 159
                        str = lng_Gets(IDS.Gas_Identify) & vbLf & lng_Gets(IDS.Connect_identifier_sample_hose_to_source_tank_fitting) & vbLf & lng_Gets(IDS.Make_sure_source_tank_contains_1234YF_refrigerant) & vbLf & lng_Gets(IDS.Press_ok_to_continue)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.GAS_IDENTIFY_WAITUSER

                    Case 144
                        str = lng_Gets(IDS.Attention) & vbLf & lng_Gets(IDS.Refrigerant_contaminated)
                        ' Unlike the other prompts, 144 answers AD_USER 1 at once instead of
                        ' waiting for a key, and the box call gets an extra 5000 argument.
                        app_MsgBox(True, MSGBOXTYP.INFO, str, 5000)
                        io_SetValue(IOTODLL.AD_USER, 1)
                        intSts = STS.WAITPHASE

                End Select

            Case IOMSG.FASE_START
            Case IOMSG.INTERVALTIME
            Case IOMSG.ORARIO1SEC
            Case IOMSG.PROCEDURECOMPLETE
        End Select


        ' On a phase start the masked id is the FSID, which is reported to remote assistance. A
        ' visible progress bar is reset, the DLL string is fetched into gstrMsgFromDll, and the
        ' debug labels are set to an ellipsis before the phase-specific layout.
        If msg = IOMSG.FASE_START Then
            ifs = intProcId
            app_GetProcPhase_RemoteAssistance(ifs)

            If gblnPrgBarView = True Then Call app_ProgressBar(False, PROGRESSTYP.SETUP)

            io_DebugString("       *app PHA: " & ifs.ToString)

            io_GetString(0, gstrMsgFromDll)

            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            Select Case ifs


                ' Each known phase sets a page sign, switches to WAITPHASE, hides every control
                ' and shows the title; the two recovery phases also show a wait text in LBLMSG1.
                Case FSID.RECUPERO_IDENTIFY_GAS
                    app_PageSign("R07")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Gas_Analyser) & vbLf & lng_Gets(IDS.Attendere)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                Case FSID.RECUPERO_IDENTIFY_GAS_CLEAR_HOSES
                    app_PageSign("R07")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Pulizia_DOT) & " " & lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                Case FSID.CARICA_HOSE_CLEAR
                    app_PageSign("C10")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                Case Else
                    ' Unknown phases take their page sign from the numeric value: converting the
                    ' enum to String gives its number, which is padded right with '?' to three
                    ' characters, so 7 becomes "?7??". The state is not changed here.
                    str = "?" & CType(ifs, String).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    ' Overwrites the text set two lines above, so the title ends up showing the
                    ' phase name.
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = ifs.ToString()
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        ' INTERVALTIME carries the phase duration in intProcId. It is kept as text in gstrTTime
        ' and used as the progress bar range starting at 0.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = CType(intProcId, String)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intProcId)
        End If

        ' ORARIO1SEC carries the elapsed value. Only while the bar is visible does the label show,
        ' for example, "30/120" and the bar move to 30.
        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView = True Then
                fMain.lblDbg2.Text = CType(intProcId, String) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intProcId)
            End If
        End If

        ' A completion id of 2 or more is stored as the abort id and marks a procedure abort
        ' unless the user has already aborted; 0 or 1 leaves the flags alone. In either case the
        ' final layout runs later in this same call.
        If msg = IOMSG.PROCEDURECOMPLETE Then
            If intProcId >= 2 Then
                gblnAbortProcId = intProcId
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If


' Re-entered via GoTo while a state sets blnInterno, so chained states such as init, LAYOUT and
' STARTPROCEDURE all run within one call.
RESTART:
        blnInterno = False

        ' Lets pending UI events run before each state step.
        Application.DoEvents()
        If intSts <> lw Then
            lw = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts
            Case STS.init

                ' Removes the previous page's controls before CtlSetup adds this page's.
                Call app_TogliControlli(fMain, False)
                blnInterno = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                Call CtlSetup()
                gblnOnChangePag = False

                blnInterno = True
                intSts = STS.STARTPROCEDURE

            Case STS.STARTPROCEDURE

                ' The state is advanced before the procedure is started. RUNPROCEDURE then waits
                ' for the PROCEDURESTART message, and because blnInterno stays False the loop
                ' stops here.
                intSts = STS.RUNPROCEDURE
                Call io_GoProcedure(IOPROC.STARTUPHOSECLEARING)


            Case STS.RUNPROCEDURE
                ' PROCEDURESTART resets gsngOlioRecuperato to 0 before the machine waits for
                ' phases.
                If msg = IOMSG.PROCEDURESTART Then
                    gsngOlioRecuperato = 0
                    intSts = STS.WAITPHASE
                End If

            ' Idle: only incoming messages move the machine out of this state.
            Case STS.WAITPHASE

            Case STS.EWID_WAITUSER
                ' A key is accepted only if it is a valid control index and that control is
                ' visible, so keys for hidden buttons are ignored. Index 3 (BTNOK) answers AD_USER
                ' 1, and any other accepted index answers 2.
                If intKey > -1 And intKey < CTL.last Then
                    If gCtl.Ctl(intKey).ctl.Visible Then
                        If gblnMsgBoxView = True Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                        End If
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        If intKey = 3 Then
                            io_SetValue(IOTODLL.AD_USER, 1)
                        Else
                            io_SetValue(IOTODLL.AD_USER, 2)
                        End If
                        gstrMsgProcedure = ""
                        intSts = STS.WAITPHASE
                    End If
                End If

            Case STS.GAS_IDENTIFY_WAITUSER
                ' Same key check, but only BTNESC (answer 2) and BTNOK (answer 1) leave the state.
                ' Another visible index just hides the buttons and clears gstrMsgProcedure.
                If intKey > -1 And intKey < CTL.last Then
                    If gCtl.Ctl(intKey).ctl.Visible Then
                        If gblnMsgBoxView = True Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                        End If
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case intKey
                            Case CTL.BTNESC
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 2)
                            Case CTL.BTNOK
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                        gstrMsgProcedure = ""
                    End If
                End If

            Case STS.GAS_IDENTIFY_WAITUSER_PRINT
                ' Both keys answer AD_USER 1: ESC skips printing, while OK prints first.
                If intKey > -1 And intKey < CTL.last Then
                    If gCtl.Ctl(intKey).ctl.Visible Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        If gblnMsgBoxView = True Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                        End If
                        Select Case intKey
                            Case CTL.BTNESC
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Case CTL.BTNOK
                                ' The buttons are disabled and pending events processed before
                                ' Stampa runs, then re-enabled after it returns and before the
                                ' answer is sent.
                                gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                Application.DoEvents()
                                intSts = STS.WAITPHASE
                                Stampa()
                                gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                    End If
                End If


            Case STS.LAYOUTFINALE
                ' Moves to WAITFINALE with OK shown. On an abort, an error message is shown and
                ' the machine waits for a key. Otherwise the process status is cleared, the next
                ' page is taken from gPagp, and done runs immediately through blnInterno.
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                If gblnAbortUser = True Or gblnAbortProc = True Then
                    Call ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                Else
                    app_IniWrite_ProcStatus("", False)

                    blnInterno = True
                    intSts = STS.done
                    pagProx = app_GotoPag(gPagp)
                End If

            Case STS.WAITFINALE
                ' Any visible control's key ends the page: done runs immediately with the page
                ' chosen by app_GotoPag(gPagp).
                If intKey > -1 And intKey < CTL.last Then
                    If gCtl.Ctl(intKey).ctl.Visible Then
                        If gblnMsgBoxView = True Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                        End If
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        blnInterno = True
                        intSts = STS.done
                        pagProx = app_GotoPag(gPagp)
                    End If
                End If

            ' Tears the page down: it hides the debug labels, closes any message box and progress
            ' bar, and returns the IO side to IOPROC.IDLE. Setting intSts to -1 means later calls
            ' match no state until a mode 1 reset. It then hands over to PAG.STBY with pagProx as
            ' the follow-up page.
            Case STS.done
                If blnInterno = True Then io_DebugString("Aiuto: blnInterno settato!!")
                blnInterno = False
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                If gblnMsgBoxView = True Then
                    Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                End If
                If gblnPrgBarView = True Then
                    Call app_ProgressBar(False, PROGRESSTYP.SETUP)
                End If
                Call io_GoProcedure(IOPROC.IDLE)
                intSts = -1
                lw = -2
                intStsMain = STSMAIN.done
                gPag = PAG.STBY

                Call app_StartPag(gPag, , pagProx)

        End Select

        ' Clearing intKey before looping stops the same key from being taken again by the next
        ' state.
        If blnInterno = True Then
            intKey = -1
            GoTo RESTART
        End If


    End Sub

    ''' <summary>
    ''' Prints the gas identify report: the header, the title in upper case, the tested or
    ''' not-tested line chosen from blnAnalyzerTest2 as on screen, and four fixed lines, then
    ''' prn_Print. A second prn_AddLine(128, "2") and prn_Print follow. It is called only from
    ''' GAS_IDENTIFY_WAITUSER_PRINT when OK is pressed.
    ''' </summary>
    Private Sub Stampa()
        Call prn_Intestazione(True)

        Call prn_AddLine(128, "1")

        Call prn_AddLine(8, lng_Gets(IDS.Gas_Identify).ToUpper)

        Call prn_AddLine(128, "1")


        If blnAnalyzerTest2 = True Then
            Call prn_AddLine(8, lng_Gets(IDS.Identifier_Tested))
        Else
            Call prn_AddLine(8, lng_Gets(IDS.Identifier_Not_Tested))
        End If

        Call prn_AddLine(8, lng_Gets(IDS.Refrigerant_tested_prn))
        Call prn_AddLine(8, lng_Gets(IDS.three_times_prn))
        Call prn_AddLine(8, lng_Gets(IDS.Refrigerant_in_hoses_prn))
        Call prn_AddLine(8, lng_Gets(IDS.Not_Ok_prn))

        Call prn_Print()
        Call prn_AddLine(128, "2")
        Call prn_Print()

    End Sub
End Module
