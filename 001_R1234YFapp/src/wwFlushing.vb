' Sequences the pages of the flushing procedure: gPagp selects the next page, an abort then
' overrides it, a move to STBY triggers a report, and app_StartPag runs only when a page was
' chosen. Between calls the flow depends on shared globals, chiefly gblnRequestChangeOil, the
' database browse request and the CoWo and Asanet flags. The start and end are recorded in the
' proc status ini and sent as IXTEVIO messages.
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
Module wwFlushing
    Dim str As String
    Public Sub wwFlushing_Automa(Optional intMode As AUTOMA = AUTOMA.none, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Dim intPagNext As PAG = -10
        Application.DoEvents()

        Select Case gPagp

            Case PAG.COWO

                intPagNext = app_gotopag(PAG.IUP)
                'settaggio flag per lancio CoWo con oggetti già inseriti
                gblnCoWoIntroProc = True
            ' Entry is also accepted from MENUMAIN, and any pending filter change request is
            ' dropped. PRC_START is set after the proc status write so the IXTEVIO message carries
            ' it.
            Case PAG.STBY, PAG.MENURRR, PAG.MENUMAIN
                gstrMsgAlarm = ""
                gstrProcedureInProgress = lng_Gets(IDS.Flushing)
                gstrTitleProcedure = PAG.FLUSHING.ToString
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""
                intPagNext = app_gotopag(PAG.IUP)
                gblnChangeFilterRequest = False
                'scrittura su procstatus.ini
                app_IniWrite_ProcStatus(PAG.FLUSHING.ToString, True)
                gstrPhaseProcedure = "PRC_START"
                'invio messaggio IXTEVIO 
                app_SendIXTEVIOMessageToServerApp(False)

            Case PAG.IUP
                ' A database browse wins over operator selection. Both branches return here
                ' through gPagReturn set to FLUSHING.
                If gblnBrowseDbRequest Then
                    gPagReturn = PAG.FLUSHING
                    intPagNext = app_gotopag(PAG.MENUDBASE)

                ElseIf gUnitConfiguration = UNITCONFIGRATION.PSA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                    gPagReturn = PAG.FLUSHING
                    intPagNext = app_gotopag(PAG.SELOPERATOR)
                Else
                    intPagNext = app_gotopag(PAG.F00)
                End If
            Case PAG.SELOPERATOR
                intPagNext = app_gotopag(PAG.F00)

            Case PAG.D11, PAG.MENUDBASE, PAG.D21
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                intPagNext = app_gotopag(PAG.IUP)
                ' Any CoWo database return goes straight to F00 with the intro flag cleared, with
                ' no extra pass through IUP.
                If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                    intPagNext = app_gotopag(PAG.F00)
                    gblnCoWoIntroProc = False
                End If

            Case PAG.F00
                ' F00 and U80 alternate while gblnRequestChangeOil stays set. Only when it is
                ' clear does F00 lead to ESI.
                If gblnRequestChangeOil Then
                    intPagNext = app_gotopag(PAG.U80)
                Else
                    intPagNext = app_gotopag(PAG.ESI)
                End If
            Case PAG.U80
                intPagNext = app_gotopag(PAG.F00)

            Case PAG.ESI

                gblnIXTEVIOTask = False
                'scrittura su procstatus.ini
                app_IniWrite_ProcStatus(PAG.FLUSHING.ToString, False)
                gstrProcedureInProgress = ""
                gstrTitleProcedure = ""
                gstrPhaseProcedure = ""
                gstrMsgProcedure = ""

                If gblnAsanetProcedure Then
                    intPagNext = app_gotopag(PAG.ASANET)
                ElseIf gblnCoWoProcedurePDF Then
                    intPagNext = app_gotopag(PAG.COWO)
                Else
                    intPagNext = app_gotopag(PAG.STBY)
                End If
        End Select

        ' An abort overrides any page chosen above. The CoWo PDF branch clears both abort flags so
        ' the next call does not abort again, and records the cancel in gblnCoWoProcedureCanceled.
        If gblnAbortUser Or gblnAbortProc Then

            gstrPhaseProcedure = "PRC_ABORT"
            'invio messaggio IXTEVIO 
            app_SendIXTEVIOMessageToServerApp(False)

            gblnIXTEVIOTask = False
            gstrProcedureInProgress = ""
            gstrTitleProcedure = ""
            gstrPhaseProcedure = ""
            gstrMsgProcedure = ""

            If gblnAsanetProcedure Then
                gblnAsanetProcedure = False
                ce_SendEventData(AsanetRunningService.ordine + ";STOP")
                intPagNext = app_gotopag(PAG.ASANET)
            ElseIf gblnCoWoProcedurePDF Then
                gblnAbortUser = False
                gblnAbortProc = False
                gblnCoWoProcedureCanceled = True
                intPagNext = app_gotopag(PAG.COWO)
            Else
                intPagNext = app_gotopag(PAG.STBY)
            End If

        End If

        If intPagNext = PAG.STBY Then
            ' Here either abort flag suppresses the normal report. After an abort, only PSA and
            ' OPEL_VAUXHALL units report, and only when an alarm message is set.
            If (Not gblnAbortProc And Not gblnAbortUser) Then
                app_AggiornaReport(PAG.FLUSHING, False)
            ElseIf gUnitConfiguration = UNITCONFIGRATION.PSA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                If gstrMsgAlarm <> "" Then
                    app_AggiornaReport(PAG.FLUSHING, False)
                End If
            End If
        End If

        ' A value still at -1 0 means no case matched and nothing aborted, so the current page is
        ' kept.
        If intPagNext <> -10 Then
            app_StartPag(gPag, -1, intPagNext)
        End If

    End Sub

End Module
