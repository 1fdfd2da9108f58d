' Sequences the pages of the charge procedure: each call reads the page in gPagp, picks the next
' page through app_gotopag, and then lets an abort override that choice. Progress between calls is
' kept only in shared globals such as gParamChargeProcedure, gblnChargeGoToRecovery and the CoWo
' flags, so the order of pages decides which branch runs next. The start and end of the procedure
' are written to the proc status ini and announced with the IXTEVIO message. A report is updated
' when the next page is STBY, and app_StartPag runs only if a page was chosen.
Option Explicit On
Imports R1234YFapp.modLingue
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modAppInput
Imports R1234YFapp.modIo
Imports R1234YFapp.modDb
Imports R1234YFapp.modCe
Imports StoreDAtaModule.modGlobal
Imports R1234YFapp.wMENU
Imports R1234YFapp.wCOWO
Imports R1234YFapp.uAsanet
Module wwCharge
    Dim str As String
    Public Sub wwCharge_Automa(Optional intMode As AUTOMA = AUTOMA.none, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        ' -10 marks that no page was chosen. If no case matches gPagp and no abort is set, the
        ' value reaches the final check and app_StartPag is not called.
        Dim intPagNext As PAG = -10
        Dim decKg As Single
        Application.DoEvents()

        Select Case gPagp

            Case PAG.COWO

                ' With the CoWo database procedure, the flow goes to D11 with CARICA as the return
                ' page and the database selection reset. Otherwise it restarts at IUP with
                ' gblnCoWoIntroProc set, so the objects already entered are reused.
                If gblnCoWoProcedureDb Then
                    'ritorno al COCO 
                    gPagReturn = PAG.CARICA
                    'lancio processo dalla pag
                    gidDbSel = 0
                    intPagNext = app_gotopag(PAG.D11)
                Else
                    intPagNext = app_gotopag(PAG.IUP)
                    'settaggio flag per lancio CoWo con oggetti già inseriti
                    gblnCoWoIntroProc = True
                End If
            ' Entry from the functions menu skips IUP and goes straight to C00 with the menu
            ' parameter, which allows the hose flush detour there.
            Case PAG.MENUFUNCTIONS
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Carica)
                gstrTitleProcedure = PAG.CARICA.ToString
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU
                intPagNext = app_gotopag(PAG.C00)
                gblnChargeGoToRecovery = False
            Case PAG.STBY, PAG.MENURRR
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Carica)
                gstrTitleProcedure = PAG.CARICA.ToString
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                intPagNext = app_gotopag(PAG.IUP)
                gblnChargeGoToRecovery = False
                'scrittura su procstatus.ini
                app_IniWrite_ProcStatus(PAG.CARICA.ToString, True)
                ' The phase is cleared above and set to PRC_START only after the proc status
                ' write, so the IXTEVIO message sent next carries the start phase.
                gstrPhaseProcedure = "PRC_START"
                'invio messaggio IXTEVIO 
                app_SendIXTEVIOMessageToServerApp(False)
            Case PAG.IUP
                gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU
                ' A pending database browse takes priority over operator selection. Both branches
                ' set CARICA as the return page, so the later database or SELOPERATOR case routes
                ' back here.
                If gblnBrowseDbRequest Then
                    gPagReturn = PAG.CARICA
                    intPagNext = app_gotopag(PAG.MENUDBASE)
                ElseIf gUnitConfiguration = UNITCONFIGRATION.PSA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                    gPagReturn = PAG.CARICA
                    intPagNext = app_gotopag(PAG.SELOPERATOR)
                Else
                    intPagNext = app_gotopag(PAG.C00)
                End If
            Case PAG.SELOPERATOR
                intPagNext = app_gotopag(PAG.C00)

            Case PAG.D11, PAG.MENUDBASE, PAG.D21
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                intPagNext = app_gotopag(PAG.IUP)
                ' Trace: a return with gblnCoWoProcedureDb set and gblnCoWoIntroProc clear goes to
                ' IUP once, setting the intro flag and clearing the database flag. The next
                ' return, or any return in analysis mode, goes to C00 and clears the intro flag.
                If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                    If gblnCoWoProcedureDb And Not gblnCoWoIntroProc Then
                        intPagNext = app_gotopag(PAG.IUP)
                        gblnCoWoIntroProc = True
                        gblnCoWoProcedureDb = False
                    Else
                        intPagNext = app_gotopag(PAG.C00)
                        gblnCoWoIntroProc = False
                    End If
                End If

            Case PAG.C00

                ' The recovery flag sends C00 to R00, whose case clears the flag and returns to
                ' C00 with the menu parameter.
                If gblnChargeGoToRecovery Then
                    intPagNext = app_gotopag(PAG.R00)
                ElseIf gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU And gblnOilType Then
                    intPagNext = app_gotopag(PAG.HOSEFLUSH)
                    gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_PROCEDURE
                Else
                    intPagNext = app_gotopag(PAG.ESI)
                End If
            Case PAG.HOSEFLUSH
                intPagNext = app_gotopag(PAG.C00)

            Case PAG.ESI
                gblnIXTEVIOTask = False

                'scrittura su procstatus.ini
                app_IniWrite_ProcStatus(PAG.CARICA.ToString, False)
                gstrProcedureInProgress = ""
                gstrPhaseProcedure = ""
                gstrTitleProcedure = ""
                gstrMsgProcedure = ""

                ' The oil type is reset in memory, in data slot 48 and in the values ini as the
                ' text 0.00. The abort block below repeats the same reset.
                gblnOilType = False
                decKg = 0.0F
                str = String.Format("{0:F2}", decKg)
                io_SetData(TYPEDATA.VALUE, 48, decKg, -1.0F)
                io_IniWriteValueString("R1234YF_values.ini", vbNullString, IOSETUPVAL.bOilType.ToString, str)

                If gblnAsanetProcedure Then
                    gblnAsanetProcedure = False
                    intPagNext = app_gotopag(PAG.ASANET)
                ElseIf gblnCoWoProcedurePDF Then
                    intPagNext = app_gotopag(PAG.COWO)
                Else
                    intPagNext = app_gotopag(PAG.STBY)
                End If
                SetTUVTestBottle(False)
            Case PAG.R00

                gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_MENU
                intPagNext = app_gotopag(PAG.C00)
                gblnChargeGoToRecovery = False

        End Select

        ' This check runs after the Select, so an abort replaces whatever page was chosen above.
        ' PRC_ABORT is sent before the phase string is cleared.
        If gblnAbortUser Or gblnAbortProc Then

            gstrPhaseProcedure = "PRC_ABORT"
            'invio messaggio IXTEVIO 
            app_SendIXTEVIOMessageToServerApp(False)

            gblnIXTEVIOTask = False
            gstrProcedureInProgress = ""
            gstrTitleProcedure = ""
            gstrPhaseProcedure = ""
            gstrMsgProcedure = ""

            'scrittura su ini del tipo di olio
            gblnOilType = False
            decKg = 0.0F
            str = String.Format("{0:F2}", decKg)
            io_SetData(TYPEDATA.VALUE, 48, decKg, -1.0F)
            io_IniWriteValueString("R1234YF_values.ini", vbNullString, IOSETUPVAL.bOilType.ToString, str)

            If gblnAsanetProcedure Then
                gblnAsanetProcedure = False
                ce_SendEventData(AsanetRunningService.ordine + ";STOP")
                intPagNext = app_gotopag(PAG.ASANET)
            ElseIf gblnCoWoProcedurePDF Then
                ' For a CoWo PDF run, both abort flags are cleared so the next call does not abort
                ' again, and the cancel is kept in gblnCoWoProcedureCanceled.
                gblnAbortUser = False
                gblnAbortProc = False
                gblnCoWoProcedureCanceled = True
                intPagNext = app_gotopag(PAG.COWO)
            Else
                intPagNext = app_gotopag(PAG.STBY)
            End If
            SetTUVTestBottle(False)

        End If

        If intPagNext = PAG.STBY Then
            ' Only gblnAbortProc blocks the normal report here, so a user abort still updates it.
            ' After a process abort, PSA and OPEL_VAUXHALL units report only when an alarm message
            ' was set.
            If Not gblnAbortProc Then
                app_AggiornaReport(PAG.CARICA, False)
            ElseIf gUnitConfiguration = UNITCONFIGRATION.PSA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                If gstrMsgAlarm <> "" Then
                    app_AggiornaReport(PAG.CARICA, False)
                End If
            End If
        End If

        If intPagNext <> -10 Then
            app_StartPag(gPag, -1, intPagNext)
        End If

    End Sub

End Module
