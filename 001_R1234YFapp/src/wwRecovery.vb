''' <summary>
''' Drives the recovery procedure as a page state machine: each call to wwRecovery_Automa reads the
''' current page gPagp, picks the next one through app_GotoPag and starts it with app_StartPag. From
''' standby or the menu the path runs through IUP, optional operator selection or database browsing,
''' R00, SCA, then ESI or V00, with U80 for an oil change. All state is held in global flags and
''' strings that other pages set, such as the abort, oil-change, vacuum and filter requests. An
''' abort check after the page switch overrides the chosen page, and reaching STBY updates the
''' recovery report.
''' </summary>
Module wwRecovery
    Private str As String 'reserved string
    ''' <summary>
    ''' Value read after the oil drain: 1 when the recovery must end with vacuum and air purge.
    ''' </summary>
    Private Enum VALUEDATA
        ''' <summary>
        ''' This is the id that io_GetData receives on the SCA page, and its value comes from
        ''' IOSETUPVAL.
        ''' </summary>
        AIRPURGE_REQUEST = IOSETUPVAL.bExitAirPurgeRecovery
    End Enum

    '****************************************************************************************************
    '*                                      wwRecovery_Automa
    '*
    '* AutomaFun dell'applicativo.
    '****************************************************************************************************
    Sub wwRecovery_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' intPag stays PAG.init when gPagp matches no case and no abort occurs, so no page is
        ' started at the end.
        Dim intPag As PAG = PAG.init    'appoggio pagina
        Dim tmpval1, tmpval2 As Single

        Application.DoEvents()

        Select Case gPagp

            Case PAG.COWO
                intPag = app_GotoPag(PAG.IUP)
                gblnCoWoIntroProc = True

            ' The process status written as True here is written back as False on ESI, and
            ' PRC_START is sent to the server app.
            Case PAG.STBY, PAG.MENURRR
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Recupero)
                gstrTitleProcedure = PAG.RECUPERO.ToString()
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                intPag = app_GotoPag(PAG.IUP)
                gblnChangeFilterRequest = False
                gblnRequestVacuumBeforeAirPurge = False
                gblnModeRecupero = LAUCHTESTPAGE.NORMAL
                Call app_IniWrite_ProcStatus(PAG.RECUPERO.ToString(), True)
                gstrPhaseProcedure = "PRC_START"
                Call app_SendIXTEVIOMessageToServerApp(False)

            Case PAG.IUP
                ' Database browsing is checked first; after that, PSA and OPEL_VAUXHALL units go
                ' through operator selection and the others go straight to R00.
                If gblnBrowseDbRequest Then
                    gPagReturn = PAG.RECUPERO
                    intPag = app_GotoPag(PAG.MENUDBASE)
                Else
                    If (gUnitConfiguration = UNITCONFIGRATION.PSA) Or (gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) Then
                        gPagReturn = PAG.RECUPERO
                        intPag = app_GotoPag(PAG.SELOPERATOR)
                    Else
                        gblnViewRecoverWeight = True
                        intPag = app_GotoPag(PAG.R00)
                    End If
                End If

            Case PAG.SELOPERATOR
                gblnViewRecoverWeight = True
                intPag = app_GotoPag(PAG.R00)

                '-------------------------------------------------------------------

            Case PAG.D11, PAG.MENUDBASE, PAG.D21
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                intPag = app_GotoPag(PAG.IUP)
                ' When a CoWo database flag is set, the run goes to R00 and replaces the IUP
                ' default chosen just above.
                If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                    intPag = app_GotoPag(PAG.R00)
                    gblnCoWoIntroProc = False
                End If

            Case PAG.U90
                gblnViewRecoverWeight = True
                intPag = app_GotoPag(PAG.R00)

            Case PAG.R00
                ' A vacuum request is checked before a filter change, and its flag is cleared so
                ' it is not acted on twice.
                If gblnRequestVacumm Then
                    gblnRequestVacumm = False
                    intPag = app_GotoPag(PAG.VUOTO)
                    'DEBUG********************************
                    io_DebugString("Vacuum from Recovery", False)
                ElseIf gblnChangeFilterRequest Then
                    intPag = app_GotoPag(PAG.U90)
                Else
                    intPag = app_GotoPag(PAG.SCA)
                End If

            Case PAG.SCA
                ' Only a value of exactly 1 leads to vacuum before air purge through V00; any
                ' other value, for example 0, ends through ESI.
                io_GetData(TYPEDATA.VALUE, VALUEDATA.AIRPURGE_REQUEST, tmpval1, tmpval2)
                If tmpval1 = 1 Then
                    gblnRequestVacuumBeforeAirPurge = True
                    intPag = app_GotoPag(PAG.V00)
                Else
                    intPag = app_GotoPag(PAG.ESI)
                End If

            Case PAG.ESI
                'Reset Variables
                gblnIXTEVIOTask = False
                Call app_IniWrite_ProcStatus(PAG.RECUPERO.ToString(), False)
                gstrProcedureInProgress = ""
                gstrTitleProcedure = ""
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""

                ' The exit goes to Asanet first, then to a CoWo PDF procedure, and otherwise to
                ' standby, which triggers the report update below.
                If gblnAsanetProcedure Then
                    gblnAsanetProcedure = False
                    intPag = app_GotoPag(PAG.ASANET)
                ElseIf gblnCoWoProcedurePDF Then
                    intPag = app_GotoPag(PAG.COWO)
                Else
                    intPag = app_GotoPag(PAG.STBY)
                End If

            Case PAG.V00
                If gblnRequestChangeOil Then
                    intPag = app_GotoPag(PAG.U80)
                Else
                    intPag = app_GotoPag(PAG.ESI)
                End If

            Case PAG.U80
                ' The request is cleared before returning to V00, so V00 then moves on to ESI and
                ' the oil change runs once per request.
                gblnRequestChangeOil = False
                intPag = app_GotoPag(PAG.V00)
        End Select


        'gestione interruzione utente
        If gblnAbortUser Or gblnAbortProc Then
            'abort
            gstrPhaseProcedure = "PRC_ABORT"
            ' This runs after the switch, so an abort replaces whatever page was chosen; PRC_ABORT
            ' is sent before the phase string is cleared.
            Call app_SendIXTEVIOMessageToServerApp(False)

            gblnIXTEVIOTask = False
            gstrProcedureInProgress = ""
            gstrTitleProcedure = ""
            gstrPhaseProcedure = ""
            gstrMsgProcedure = ""
            If gblnAsanetProcedure Then
                gblnAsanetProcedure = False
                ce_SendEventData(AsanetRunningService.ordine & ";STOP")
                intPag = app_GotoPag(PAG.ASANET)
            ElseIf gblnCoWoProcedurePDF Then
                ' Only this branch resets the abort flags; it also marks the CoWo procedure as
                ' canceled.
                gblnAbortUser = False
                gblnAbortProc = False
                gblnCoWoProcedureCanceled = True
                intPag = app_GotoPag(PAG.COWO)
            Else
                intPag = app_GotoPag(PAG.STBY)
            End If
        End If

        If intPag = PAG.STBY Then

            ' Only gblnAbortProc is tested here. When it is set, the report is written only for
            ' PSA or OPEL_VAUXHALL units with a non-empty alarm message.
            If Not gblnAbortProc Then
                Call app_AggiornaReport(PAG.RECUPERO)

            Else 'aggiungo per ptv
                If (gUnitConfiguration = UNITCONFIGRATION.PSA) Or (gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) Then
                    If gstrMsgAlarm <> "" Then
                        Call app_AggiornaReport(PAG.RECUPERO)
                    End If
                End If
            End If
        End If

        If intPag <> PAG.init Then Call app_StartPag(gPag, , intPag)

    End Sub

End Module
