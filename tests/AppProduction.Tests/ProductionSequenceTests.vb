Imports System.Windows.Forms
Imports R1234YFapp

' V13 The production test sequence: Production › Start, each of its 26 steps answered at its page as the
' production staff would (the board answering with the sensor file's values), to the printed report.
Public Class ProductionSequenceTests

    Private Shared ReadOnly Nonpublic As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static

    ' The scale a calibration page calibrates (its sensors.txt key).
    Private Shared Function Scale(ByVal p As PAG) As String
        Select Case p
            Case PAG.T10 : Return "tank_weight"
            Case PAG.T20 : Return "oil_in"
            Case PAG.T70 : Return "oil_in2"
            Case PAG.T40 : Return "dye"
            Case Else : Return "oil_out"
        End Select
    End Function

    ' The key the keypad test asks for next.
    Private Shared Function KeypadKey() As Keys
        Dim t = GetType(uKeypad)
        Dim keys_ As Array = CType(t.GetField("uKey", Nonpublic).GetValue(Nothing), Array)
        Dim order As Integer() = CType(t.GetField("aProdTestKeyPad", Nonpublic).GetValue(Nothing), Integer())
        Dim k = keys_.GetValue(order(CInt(t.GetField("intKeyProdTest", Nonpublic).GetValue(Nothing))))
        Return CType(CInt(k.GetType().GetField("key").GetValue(k)), Keys)
    End Function

    ' The page and the step under way, for the failure messages.
    Private Shared Function Where() As String
        Dim t As String = ""
        If gintProductionTest >= 0 AndAlso gintProductionTest < aEmeaProductionTestsSequence.Length Then t = " " & CType(aEmeaProductionTestsSequence(gintProductionTest), PRODUCTION_TESTS).ToString
        Return "page " & gPag.ToString & " (from " & gPagp.ToString & "), step " & gintProductionTest & t & " mode " & gModeTrial.ToString
    End Function

    Private Shared Function NotPassed() As String
        For i = 0 To aEmeaProductionTestsSequence.Length - 1
            Dim t = aEmeaProductionTestsSequence(i)
            If aProdTests(t) <> TEST_STATUS.PASSED Then Return i & " " & CType(t, PRODUCTION_TESTS).ToString & " " & CType(aProdTests(t), TEST_STATUS).ToString
        Next
        Return "none"
    End Function

    ' One answer at the page of the step under way.
    Private Shared Sub Answer(ByVal weights As Dictionary(Of PAG, Integer))
        Dim s As String = Screen()
        Select Case gPag
            Case PAG.I70
                If s.Contains("Barcode") Then
                    Station.Press(Keys.Escape) ' typed on the keypad, not read from a bar code
                Else
                    Entered(2, "A15001001EU")
                End If
            Case PAG.I20
                Entered(3, Now.AddMinutes(1).ToString("dd/MM/yyyy-HH:mm", Globalization.CultureInfo.InvariantCulture))
            Case PAG.KEYPAD
                Station.Press(KeypadKey())
            Case PAG.T10, PAG.T20, PAG.T70, PAG.T40, PAG.T30
                If gblnMsgBoxView Or Not gCtl.Ctl(2).ctl.Visible Then
                    Station.Press(Keys.Enter)
                ElseIf weights.ContainsKey(gPag) AndAlso weights(gPag) >= 3 Then
                    ' the three weights entered: the board checks them
                Else
                    ' 0, the full weight, then half of it as the check: on the scale and typed in.
                    Dim n As Integer = If(weights.ContainsKey(gPag), weights(gPag), 0)
                    Dim kg As Double = {0, 20, 10}(n Mod 3) * If(gPag = PAG.T10, 1, 10)
                    Station.Sensor(Scale(gPag), kg.ToString(Globalization.CultureInfo.InvariantCulture))
                    Station.Wait(Function() False, 0.6)
                    Entered(2, kg.ToString(If(gPag = PAG.T10, "00.000", "0"), Globalization.CultureInfo.InvariantCulture))
                    weights(gPag) = n + 1
                End If
            Case PAG.SERVICEDISPLAY
                ' The readings looked at, Esc ends the display; OK: they were right.
                Station.Press(If(s.Contains("Press OK if passed"), Keys.Enter, Keys.Escape))
            Case PAG.MANUALAIRPURGE
                ' OK opens the air valve, OK again closes it once the air is out; then Esc ends the purge.
                If s.Contains("Ok OFF") Or Not weights.ContainsKey(gPag) Then
                    weights(gPag) = 1
                    Station.Press(Keys.Enter)
                ElseIf s.Contains("Ok ON") Then
                    Station.Press(Keys.Escape)
                Else
                    Station.Press(Keys.Enter)
                End If
            Case PAG.UL0
                If s.Contains("UL sample weight") AndAlso Not s.Contains("Salvare") Then Station.Sensor("tank_weight", "20")
                Station.Press(Keys.Enter)
            Case PAG.TT0
                ' Automatic, with the tank empty; filled again once the tare is set.
                If s.Contains("Modalita automatica?") Then Station.Sensor("tank_weight", "0")
                If s.Contains("Procedura completata") Then Station.Sensor("tank_weight", "10")
                Station.Press(Keys.Enter)
            Case Else
                Station.Press(Keys.Enter)
                If gModeTrial = wCollaudi.GIDTRIAL.HIGH_VOLTAGE_TEST AndAlso Station.Wait(Function() gblnTUVShutdown, 2) Then
                    ' The high-voltage test: the unit turned off for the tester and on again. At boot the program
                    ' reads its settings and resumes the sequence at the step it stored.
                    gblnTUVShutdown = False
                    Dim stepBefore = Where()
                    app_ReadIniValues()
                    Assert.True(gblnProductionTestOnBoot, "restart after " & stepBefore & ": " & Where() & " ini PT=" & gauIni(GINIKEY.PT).Val & " ship=" & gblnShipMode & " gUS=" & gUS.ToString)
                    app_StartPag(gPag, -1, PAG.PRODUCTIONTEST)
                End If
        End Select
    End Sub

    <Fact>
    Public Sub V13_ProductionSequenceToItsReport()
        Station.Run(Sub()
                        Station.Sensor("phase_seconds", "0.5")
                        Station.Sensor("transfer_seconds", "1")
                        Station.Sensor("tank_weight", "10")
                        ProductionMenu()
                        Pick(0)
                        WaitText("Production session Will be restarted")
                        Station.Press(Keys.Enter)
                        Dim weights As New Dictionary(Of PAG, Integer)
                        Dim until = DateTime.Now.AddSeconds(600)
                        Do While DateTime.Now < until AndAlso (gintProductionTest >= 0 OrElse gPag = PAG.PRODUCTIONTEST)
                            Station.Wait(Function() False, If(gPag = PAG.KEYPAD, 0.1, 0.8))
                            ' The report's page: its OK is the end of the sequence, not a step's answer.
                            If gModeTrial = wCollaudi.GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT Then Exit Do
                            Answer(weights)
                        Loop
                        Try
                            ' The report's page goes on at the next key: the report printed, then OK confirms it.
                            Station.Press(Keys.Enter)
                            ' Every step passed: the report printed (PRINT_PRODUCTION_TEST_REPORT), its validity confirmed.
                            Assert.True(Station.Wait(Function() Station.Printed().Contains(lng_Gets(IDS.Production_test_results_prn)), 30), Where() & " first step not passed: " & NotPassed() & " showing " & Screen())
                            Dim report As String = Station.Printed()
                            For Each t In aProdTestNames4Printer
                                Assert.Contains(lng_Gets(t), report)
                            Next
                            Assert.Contains(lng_Gets(aProdTestStatus4Printer(TEST_STATUS.PASSED)), report)
                            Assert.DoesNotContain(lng_Gets(aProdTestStatus4Printer(TEST_STATUS.FAILED)), report)
                            Assert.DoesNotContain(lng_Gets(aProdTestStatus4Printer(TEST_STATUS.SKIPPED)), report)
                            ' Its validity confirmed: the unit is set for shipping and asks to be restarted.
                            If Not Station.Wait(Function() gblnShipMode, 2) Then Station.Press(Keys.Enter)
                            Assert.True(Station.Wait(Function() gblnShipMode, 5), Where() & " showing " & Screen())
                            Assert.Equal(-1, gintProductionTest)
                        Finally
                            ' As after the restart the unit needs: the shared station goes on as a user's unit.
                            gblnShipMode = False
                            gblnTUVShutdown = False
                            gUS = GUNITSTATUS.USER
                            gauIni(GINIKEY.UNITSTATUS).Val = CStr(gUS)
                            app_IniWriteVal(GINIKEY.UNITSTATUS)
                        End Try
                    End Sub)
    End Sub
End Class
