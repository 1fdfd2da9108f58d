''' <summary>
''' Chooses the next page of the automatic test each time one of its pages finishes, switching on
''' the page just left (gPagp) and starting the chosen page at the end. The usual path is standby or
''' menu, IUP, optional SELOPERATOR, A00, optional HOSEFLUSH, R00, SCA, V00, C00 and ESI, which
''' clears the procedure state and goes to ASANET, COWO or standby. Flags set by those pages add
''' detours. After the switch, any abort overrides the choice, and a return to standby also updates
''' the report.
''' </summary>
Module wwAutomatic

    Private str As String

    ''' <summary>
    ''' The parameters are not read; every call advances the sequence by one page.
    ''' </summary>
    Public Sub wwAutomatic_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim PAGNxt As PAG = PAG.init

        Application.DoEvents()

        Select Case gPagp

            '************************************'
            '           TEST AUTOMATICO          '
            '************************************'

            Case PAG.COWO
                ' With gblnCoWoProcedureDb set, the run starts at D11 with AUTOMATICA as its
                ' return page; otherwise it starts at IUP with the intro flag set.
                If gblnCoWoProcedureDb Then
                    gPagReturn = PAG.AUTOMATICA
                    gidDbSel = 0
                    PAGNxt = app_GotoPag(PAG.D11)
                Else
                    PAGNxt = app_GotoPag(PAG.IUP)
                    gblnCoWoIntroProc = True
                End If

            Case PAG.STBY, PAG.MENURRR

                ' Resets the procedure texts and modes, announces PRC_START to the server app,
                ' clears both detour flags and records the procedure as running.
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Automatica)
                gstrTitleProcedure = PAG.AUTOMATICA.ToString
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                gblnModeVacuum = LAUCHTESTPAGEVACUUM.NORMAL
                gblnModeRecupero = LAUCHTESTPAGE.NORMAL
                gstrPhaseProcedure = "PRC_START"
                app_SendIXTEVIOMessageToServerApp()
                PAGNxt = app_GotoPag(PAG.IUP)
                gblnChargeGoToRecovery = False
                gblnChangeFilterRequest = False

                app_IniWrite_ProcStatus(PAG.AUTOMATICA.ToString, True)

            Case PAG.D11, PAG.MENUDBASE, PAG.D21
                ' With a CoWo database flag, the first pass (intro not yet done) goes to IUP and
                ' clears gblnCoWoProcedureDb, and the next pass goes to A00 and clears the intro
                ' flag, so the intro runs once.
                gblnBrowseDbRequest = False   'comincia la procedura fresh start
                gPagReturn = PAG.init 'imposto pagina di ritorno come inesistente
                PAGNxt = app_GotoPag(PAG.IUP)

                If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                    If gblnCoWoProcedureDb And Not gblnCoWoIntroProc Then
                        PAGNxt = app_GotoPag(PAG.IUP)
                        gblnCoWoIntroProc = True
                        gblnCoWoProcedureDb = False
                    Else
                        PAGNxt = app_GotoPag(PAG.A00)
                        gblnCoWoIntroProc = False
                    End If
                End If

            Case PAG.IUP
                If gblnBrowseDbRequest Then
                    gPagReturn = PAG.AUTOMATICA
                    PAGNxt = app_GotoPag(PAG.MENUDBASE)
                ElseIf gUnitConfiguration = UNITCONFIGRATION.WELRATIX Or gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN Then
                    gPagReturn = PAG.AUTOMATICA
                    PAGNxt = app_GotoPag(PAG.SELOPERATOR)
                Else
                    PAGNxt = app_GotoPag(PAG.A00)
                End If

            Case PAG.SELOPERATOR
                PAGNxt = app_GotoPag(PAG.A00)

            Case PAG.A00
                ' gblnAutomaticSkipToVacuum bypasses R00 and SCA, both here and after HOSEFLUSH.
                If gblnAutomaticGoHoseFlush Then
                    PAGNxt = app_GotoPag(PAG.HOSEFLUSH)
                Else
                    If Not gblnAutomaticSkipToVacuum Then
                        gblnViewRecoverWeight = True
                        PAGNxt = app_GotoPag(PAG.R00)
                    Else
                        PAGNxt = app_GotoPag(PAG.V00)
                    End If

                End If

            Case PAG.HOSEFLUSH
                If Not gblnAutomaticSkipToVacuum Then
                    gblnViewRecoverWeight = True
                    PAGNxt = app_GotoPag(PAG.R00)
                Else
                    PAGNxt = app_GotoPag(PAG.V00)
                End If

            Case PAG.U90
                gblnViewRecoverWeight = True
                PAGNxt = app_GotoPag(PAG.R00)

            Case PAG.R00
                ' C00 with gblnChargeGoToRecovery set goes to R00, which sends the run back to C00
                ' and clears the flag, so the next C00 ends at ESI.
                If gblnChargeGoToRecovery Then
                    gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU
                    PAGNxt = app_GotoPag(PAG.C00)
                    gblnChargeGoToRecovery = False
                ElseIf gblnChangeFilterRequest Then
                    PAGNxt = app_GotoPag(PAG.U90)
                Else
                    PAGNxt = app_GotoPag(PAG.SCA)
                End If

            Case PAG.SCA
                PAGNxt = app_GotoPag(PAG.V00)

            Case PAG.V00
                ' U80 clears the request and returns here, so the second V00 pass goes on to C00.
                If gblnRequestChangeOil Then
                    PAGNxt = app_GotoPag(PAG.U80)
                Else
                    gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU
                    PAGNxt = app_GotoPag(PAG.C00)
                End If

            Case PAG.U80
                gblnRequestChangeOil = False
                PAGNxt = app_GotoPag(PAG.V00)

            Case PAG.C00
                If gblnChargeGoToRecovery Then
                    PAGNxt = app_GotoPag(PAG.R00)
                Else
                    PAGNxt = app_GotoPag(PAG.ESI)
                End If

            Case PAG.ESI
                ' Ends the run: it clears the running status, empties the texts and resets the oil
                ' type to 0, which is written to the ini file with two decimals in the current
                ' culture.
                gblnIXTEVIOTask = False
                app_IniWrite_ProcStatus(PAG.AUTOMATICA.ToString, False)

                gstrProcedureInProgress = ""
                gstrPhaseProcedure = ""
                gstrTitleProcedure = ""
                gstrMsgProcedure = ""
                gblnOilType = False
                Dim intOilType As Single = 0
                str = String.Format("{0:F2}", intOilType)
                io_SetData(TYPEDATA.VALUE, 48, intOilType)

                ' Salvataggio di CW dei valori relativi ai principali setup
                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString, str)

                If gblnAsanetProcedure Then
                    ' fine procedura asanet
                    gblnAsanetProcedure = False
                    PAGNxt = app_GotoPag(PAG.ASANET)
                ElseIf gblnCoWoProcedurePDF Then
                    PAGNxt = app_GotoPag(PAG.COWO)
                Else
                    PAGNxt = app_GotoPag(PAG.STBY)
                End If

        End Select

        ' Runs after the switch and replaces any page chosen there; the exit order ASANET, COWO,
        ' standby matches ESI.
        If gblnAbortUser Or gblnAbortProc Then

            'gestiamo abort pieno-vuoto-aspira
            gstrPhaseProcedure = "PRC_ABORT"
            app_SendIXTEVIOMessageToServerApp()
            gblnIXTEVIOTask = False

            gstrProcedureInProgress = ""
            gstrTitleProcedure = ""
            gstrPhaseProcedure = ""
            gstrMsgProcedure = ""
            gblnOilType = False
            Dim intOilType As Single = 0
            str = String.Format("{0:F2}", intOilType)
            io_SetData(TYPEDATA.VALUE, 48, intOilType)

            ' Salvataggio di CW dei valori relativi ai principali setup
            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString, str)

            If gblnAsanetProcedure Then
                ' abort procedura asanet
                gblnAsanetProcedure = False
                ce_SendEventData(uAsanet.AsanetRunningService.ordine & ";STOP")
                PAGNxt = app_GotoPag(PAG.ASANET)
            ElseIf gblnCoWoProcedurePDF Then
                ' For a CoWo PDF run, the abort flags are cleared and the cancel flag is set
                ' instead.
                gblnAbortUser = False
                gblnAbortProc = False
                gblnCoWoProcedureCanceled = True
                PAGNxt = app_GotoPag(PAG.COWO)
            Else
                PAGNxt = app_GotoPag(PAG.STBY)
            End If

        End If

        If PAGNxt = PAG.STBY Then

            ' After a procedure abort, the report is updated only for the two configurations
            ' routed to SELOPERATOR, and only if an alarm message was recorded; an operator abort
            ' alone still updates it.
            If Not gblnAbortProc Then
                app_AggiornaReport(PAG.AUTOMATICA)
            ElseIf (gUnitConfiguration = UNITCONFIGRATION.WELRATIX Or gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN) Then
                If gstrMsgAlarm <> "" Then
                    app_AggiornaReport(PAG.AUTOMATICA)
                End If
            End If


        End If

        ' PAG.init remains when gPagp matched no case and no abort occurred, so no page is
        ' started.
        If PAGNxt <> PAG.init Then
            app_StartPag(gPag, , PAGNxt)
        End If


    End Sub


End Module
