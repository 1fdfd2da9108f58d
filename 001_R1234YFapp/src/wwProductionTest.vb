' Drives the production test sequence: aEmeaProductionTestsSequence lists test ids in order,
' gintProductionTest is the current position saved in ini entry 5, and aProdTests holds each
' test's status by id. On each call, the status reported for the current test is stored and the
' position moves past tests that already have a result. The first test still NOT_PERFOMED is then
' launched through its page and trial mode. Finishing opens the report print page only when every
' test passed, while an abort, a list exit or a TUV shutdown returns to the entry page.
Option Explicit On
Imports R1234YFapp.modLingue
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modAppInput
Imports R1234YFapp.modIo
Imports R1234YFapp.modDb
Imports R1234YFapp.wCOWO
Imports R1234YFapp.uInitPage
Imports R1234YFapp.wCollaudi
Imports R1234YFapp.wServiceDisplay
Module wwProductionTest
    Dim pagP As PAG
    Public Sub wwProductionTest_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Dim intNrTest As Integer
        Dim intPagNext As Integer
        Dim blnExit As Boolean = False
        Dim blnProductionTestCompleted As Boolean = False
        Dim blnStartPage As Boolean = False
        Application.DoEvents()

        ' Abort flags from earlier pages are discarded unless an exit was requested, in which case
        ' they reach the abort block at the end.
        If gblnExitProductionTest = False Then
            gblnAbortUser = False
            gblnAbortProc = False
        End If

        ' blnStartPage set to True prevents launching a test page, and the NOT_PERFOMED status
        ' makes the loop below stop at once.
        If gblnTUVShutdown Then
            app_SetShipMode()
            intPagNext = app_gotopag(pagP)
            gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
            blnStartPage = True
        End If

        If gPagp = PAG.STBY Or gPagp = PAG.MENUPRODUCTION Then

            If gblnProductionTestResumed Then
                gblnProductionTestResumed = False
                ' Test results are reset only when the prod ini file is missing.
                If Not System.IO.File.Exists(App.strPath & "R1234YF_prod.ini") Then
                    app_ResetProdTests()
                End If
                gblnProductionTestListExited = False
                intPagNext = app_gotopag(PAG.PRODUCTIONTESTLIST)
                gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
                blnStartPage = True
            End If

            'push status to variables
            For intNrTest = 0 To 25
                aProdTests(intNrTest) = app_GetProdTestStatus(intNrTest)
            Next intNrTest
            ' pagP is set only on entry from STBY or MENUPRODUCTION. It is the return page for
            ' every exit path.
            pagP = gPagp

        End If

        ' A stored position beyond the sequence is replaced by the last test reported by
        ' app_GetProdGetLastTest and saved, and the loop is skipped.
        If gintProductionTest > aEmeaProductionTestsSequence.Length - 1 Then
            gintProductionTest = app_GetProdGetLastTest()
            gauIni(5).Val = CStr(gintProductionTest)
            app_IniWriteVal(5)
            blnProductionTestCompleted = True
            blnStartPage = True
            intPagNext = app_gotopag(pagP)
            gblnExitProductionTest = False
        End If

        ' Leaving the list page is handled as a user abort: setting gblnAbortUser routes to the
        ' abort block, which resets the position.
        If gblnProductionTestListExited Then
            gblnProductionTestListExited = False
            gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
            blnStartPage = True
            gblnAbortUser = True
        End If

        Do Until blnProductionTestCompleted

            ' A status other than NOT_PERFOMED is a result to record. Recording and advancing
            ' repeat while the next stored status is also a result, so tests already done are
            ' skipped.
            If gintProductionTestStatus <> TEST_STATUS.NOT_PERFOMED Then

                'Push Test status into TEST variable and save it
                aProdTests(aEmeaProductionTestsSequence(gintProductionTest)) = gintProductionTestStatus
                app_UpdateProdTest(aEmeaProductionTestsSequence(gintProductionTest), gintProductionTestStatus)

                'Added to remove casual Bottle test indication 
                If gintProductionTest = 24 And gintProductionTestStatus = TEST_STATUS.SKIPPED Then
                    gintProductionTest = gintProductionTest + 2
                End If
                ' Position 25 also writes its status onto the test at position 24, both in memory
                ' and in storage.
                If gintProductionTest = 25 Then aProdTests(aEmeaProductionTestsSequence(gintProductionTest - 1)) = gintProductionTestStatus
                If gintProductionTest = 25 Then app_UpdateProdTest(aEmeaProductionTestsSequence(gintProductionTest - 1), gintProductionTestStatus)
                gintProductionTest += 1
                'save variable
                gauIni(5).Val = CStr(gintProductionTest)
                app_IniWriteVal(5)


                ' At the end, the position is saved as -1. blnExit then stays True only if every
                ' test in the sequence is PASSED.
                If gintProductionTest > aEmeaProductionTestsSequence.Length - 1 Then
                    blnExit = True
                    blnStartPage = True
                    gblnExitProductionTest = False
                    gintProductionTest = -1
                    gauIni(5).Val = CStr(gintProductionTest)
                    app_IniWriteVal(5)

                    Dim intProductionTest As Integer

                    For intNrTest = 0 To aEmeaProductionTestsSequence.Length - 1

                        intProductionTest = aEmeaProductionTestsSequence(intNrTest)

                        'classe TEST_STATUS controls
                        If aProdTests(intProductionTest) <> TEST_STATUS.PASSED Then
                            blnExit = False
                        End If
                    Next intNrTest

                    'Production test report
                    If blnExit Then

                        gModeTrial = GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT
                        intPagNext = app_gotopag(PAG.CF0)

                    Else

                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Production_tests_are_incompleted), 2500, False, "")
                        intPagNext = app_gotopag(pagP)

                    End If

                    blnProductionTestCompleted = True

                Else

                    'Get next test status
                    gintProductionTestStatus = aProdTests(aEmeaProductionTestsSequence(gintProductionTest))

                End If

            Else

                blnProductionTestCompleted = True

            End If

        Loop

        'Start gPage Production test
        If blnStartPage = False Then

            Dim intProductionTest As PRODUCTION_TESTS
            Dim pagTest As PAG

            ' The test id picks its page and trial mode. Some tests also set display or launch
            ' flags, and the first oil injection calibration uses the load cell display only
            ' outside the EMEA market.
            intProductionTest = aEmeaProductionTestsSequence(gintProductionTest)
            pagTest = aProdTestPages(intProductionTest)
            gModeTrial = aProdTestTrialModes(intProductionTest)

            Select Case intProductionTest
                Case PRODUCTION_TESTS.OIL_INJECT_1_CALIBRATION
                    If gidMarket <> GMARKET.EMEA Then
                        gModeServiceDisplay = GIDSERVICEDISPLAY.LOADCELLS
                    End If
                Case PRODUCTION_TESTS.LOADCELLS_VERIFICATION
                    gModeServiceDisplay = GIDSERVICEDISPLAY.LOADCELLS
                Case PRODUCTION_TESTS.PRESSURES_VERIFICATION
                    gModeServiceDisplay = GIDSERVICEDISPLAY.PRESSURE
                Case PRODUCTION_TESTS.RECOVERY_TEST
                    gblnViewRecoverWeight = True
                    gblnModeRecupero = LAUCHTESTPAGE.FROM_PRODTEST
                Case PRODUCTION_TESTS.VACUUM_TEST
                    gblnModeVacuum = LAUCHTESTPAGEVACUUM.FROM_PRODTEST
            End Select
            intPagNext = app_gotopag(pagTest)

        End If

        If gblnAbortUser Or gblnAbortProc Then
            ' The in-memory position becomes -1, while ini entry 5 is restored to its default
            ' value.
            gblnExitProductionTest = False
            intPagNext = app_gotopag(pagP)
            gblnAbortUser = False
            gblnAbortProc = False
            gintProductionTest = -1
            gauIni(5).Val = gauIni(5).ValDef
            app_IniWriteVal(5)
        End If

        app_StartPag(gPag, -1, intPagNext)

    End Sub

End Module
