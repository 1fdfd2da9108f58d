''' <summary>
''' Drives the vacuum procedure as a page state machine: each call to wwVacuum_Automa picks the next
''' page from gPagp through app_GotoPag and, once one is picked, starts it with app_StartPag. From
''' standby or the menu the path runs through IUP, optional operator selection or database browsing,
''' then V00 and ESI, looping through U80 when an oil change is requested. Arriving from the
''' RECUPERO page also leads to V00. Abort flags checked after the switch override the chosen page.
''' </summary>
Module wwVacuum
    Private str As String 'reserved string

    '****************************************************************************************************
    '*                                      wwVacuum_Automa
    '*
    '* AutomaFun dell'applicativo.
    '****************************************************************************************************
    Sub wwVacuum_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' intPag stays PAG.init when no case matches and no abort occurs, so app_StartPag is not
        ' called.
        Dim intPag As PAG = PAG.init    'appoggio pagina
        Application.DoEvents()

        Select Case gPagp

            Case PAG.COWO
                intPag = app_GotoPag(PAG.IUP)
                gblnCoWoIntroProc = True

            Case PAG.STBY, PAG.MENURRR
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Vuoto)
                gstrTitleProcedure = PAG.VUOTO.ToString
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                intPag = app_GotoPag(PAG.IUP)
                gblnModeVacuum = LAUCHTESTPAGEVACUUM.NORMAL
                ' This marks the vacuum procedure as running, and ESI writes it back as False;
                ' PRC_START is sent to the server app only after the phase is set.
                Call app_IniWrite_ProcStatus(PAG.VUOTO.ToString(), True)
                gstrPhaseProcedure = "PRC_START"
                Call app_SendIXTEVIOMessageToServerApp(False)

            Case PAG.IUP
                If gblnBrowseDbRequest Then
                    gPagReturn = PAG.VUOTO
                    intPag = app_GotoPag(PAG.MENUDBASE)
                Else
                    ' PSA and OPEL_VAUXHALL units pass through operator selection with VUOTO as
                    ' the return page, while the others go straight to V00.
                    If (gUnitConfiguration = UNITCONFIGRATION.PSA) Or (gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) Then
                        gPagReturn = PAG.VUOTO
                        intPag = app_GotoPag(PAG.SELOPERATOR)
                    Else
                        intPag = app_GotoPag(PAG.V00)
                    End If
                End If

            Case PAG.SELOPERATOR
                intPag = app_GotoPag(PAG.V00)

                '-------------------------------------------------------------------

            Case PAG.D11, PAG.MENUDBASE, PAG.D21
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                intPag = app_GotoPag(PAG.IUP)
                ' When a CoWo database flag is set, the run skips IUP and continues at V00.
                If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                    intPag = app_GotoPag(PAG.V00)
                    gblnCoWoIntroProc = False
                End If

            Case PAG.RECUPERO
                ' When gPagp is RECUPERO, the run goes straight to V00 without the start-up steps
                ' of the standby case.
                intPag = app_GotoPag(PAG.V00)

            Case PAG.V00
                If gblnRequestChangeOil Then
                    intPag = app_GotoPag(PAG.U80)
                Else
                    intPag = app_GotoPag(PAG.ESI)
                End If

            Case PAG.U80
                ' Clearing the request first stops V00 from sending back to U80, so one oil change
                ' runs per request.
                gblnRequestChangeOil = False
                intPag = app_GotoPag(PAG.V00)

            Case PAG.ESI
                'Reset Variables
                gblnIXTEVIOTask = False
                Call app_IniWrite_ProcStatus(PAG.VUOTO.ToString(), False)
                gstrProcedureInProgress = ""
                gstrTitleProcedure = ""
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""

                ' Asanet takes priority over a CoWo PDF procedure; otherwise the run goes to
                ' standby, where the report is updated.
                If gblnAsanetProcedure Then
                    gblnAsanetProcedure = False
                    intPag = app_GotoPag(PAG.ASANET)
                ElseIf gblnCoWoProcedurePDF Then
                    intPag = app_GotoPag(PAG.COWO)
                Else
                    intPag = app_GotoPag(PAG.STBY)
                End If

        End Select

        'gestione interruzione utente
        If gblnAbortUser Or gblnAbortProc Then
            'abort
            gstrPhaseProcedure = "PRC_ABORT"
            ' The abort phase is reported before the strings are cleared, and only the CoWo branch
            ' resets the abort flags.
            Call app_SendIXTEVIOMessageToServerApp(False)

            gblnIXTEVIOTask = False
            gstrProcedureInProgress = ""
            gstrTitleProcedure = ""
            gstrPhaseProcedure = ""
            gstrMsgProcedure = ""
            If gblnAsanetProcedure Then
                gblnAsanetProcedure = False
                ' This sends the Asanet order value followed by ";STOP" before returning to the
                ' Asanet page.
                ce_SendEventData(AsanetRunningService.ordine & ";STOP")
                intPag = app_GotoPag(PAG.ASANET)
            ElseIf gblnCoWoProcedurePDF Then
                gblnAbortUser = False
                gblnAbortProc = False
                gblnCoWoProcedureCanceled = True
                intPag = app_GotoPag(PAG.COWO)
            Else
                intPag = app_GotoPag(PAG.STBY)
            End If
        End If

        If intPag = PAG.STBY Then
            ' Either abort flag stops the report, except on PSA or OPEL_VAUXHALL units with a
            ' non-empty alarm message.
            If Not gblnAbortProc And Not gblnAbortUser Then
                Call app_AggiornaReport(PAG.VUOTO)
            Else

                If (gUnitConfiguration = UNITCONFIGRATION.PSA) Or (gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) Then
                    If gstrMsgAlarm <> "" Then
                        Call app_AggiornaReport(PAG.VUOTO)
                    End If
                End If
            End If
        End If

        If intPag <> PAG.init Then Call app_StartPag(gPag, , intPag)

    End Sub

End Module
