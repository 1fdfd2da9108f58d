Imports System.Windows.Forms
Imports R1234YFapp

' P01-P05: each service procedure from its standby key through its pages (sequencer and page automata)
' to the results page, with the I/O board stand-in playing the unit: the results, the ticket and the
' service log row follow from sensors.txt and the amounts entered.
Public Class ProcedureTests

    ' Vehicle data page (IUP): its OK opens after its 3-s timer.
    Private Shared Sub VehicleData()
        ' Waits for the vehicle data page and lets its 3-s timer run out with a 3.5-s pause whose
        ' predicate never holds. Enter then accepts the page as filled.
        Station.WaitPage(PAG.IUP)
        Station.Wait(Function() False, 3.5)
        Station.Press(Keys.Enter)
    End Sub

    ' Results page: OK prints the ticket, Esc (once the buttons are back, 2 s) leaves.
    Private Shared Sub PrintAndLeave()
        Station.Press(Keys.Enter)
        ' The 2.5-s pause outlasts the 2 s before the buttons come back, so the Esc that follows
        ' is taken.
        Station.Wait(Function() False, 2.5)
        Station.Press(Keys.Escape)
    End Sub

    <Fact>
    Public Sub P03_Vacuum_runs_the_time_entered_and_the_leak_test()
        Station.Run(Sub()
                        Station.Standby()
                        ' No pressure left and no leak, so the vacuum and its leak test pass.
                        Station.Sensor("low_pressure", "0")
                        Station.Sensor("leak_mbar", "0")
                        ' The log row count before the run, so the test can tell that exactly one
                        ' row is added.
                        Dim rows = Station.ReportRows()
                        Station.Press(Keys.F4)
                        VehicleData()
                        Station.WaitPage(PAG.V00)
                        ' The proposed vacuum time, 15 min, is on screen before Enter takes it.
                        Station.Wait(Function() Station.Shown().Contains("15"))
                        Station.Press(Keys.Enter) ' the time proposed
                        Station.Wait(Function() gblnMsgBoxView)
                        Station.Press(Keys.Enter) ' leak test: yes
                        ' The whole vacuum ends within 30 s, so the 15:00 shown is the procedure's
                        ' count, not elapsed time.
                        Station.WaitPage(PAG.ESI, 30)
                        Assert.Contains("15:00", Station.Shown())
                        PrintAndLeave()
                        Station.WaitPage(PAG.STBY)
                        Assert.Contains("15:00 min", Station.Printed())
                        Assert.Equal(rows + 1, Station.ReportRows())
                        ' As these tests read them, a row's last six fields are: refrigerant
                        ' recovered, refrigerant charged, oil recovered, a whole number present
                        ' when an oil amount was set, vacuum minutes, and a final 1. Here only the
                        ' 15 minutes of vacuum are filled.
                        Assert.EndsWith(";;;;;15;1", Station.LastReportRow())
                    End Sub)
    End Sub

    <Fact>
    Public Sub P02_Recovery_moves_the_vehicle_refrigerant_and_oil()
        Station.Run(Sub()
                        Station.Standby()
                        ' 0.45 of refrigerant and 15 of oil in the vehicle, 8 in the tank, 40
                        ' already in the oil drain.
                        Station.Sensor("vehicle_refrigerant", "0.45")
                        Station.Sensor("vehicle_oil", "15")
                        Station.Sensor("tank_weight", "8")
                        Station.Sensor("oil_out", "40")
                        ' A 4-s air purge, which runs after the print and ends the results page by
                        ' itself.
                        Station.Sensor("airpurge_seconds", "4")
                        Station.Press(Keys.F3)
                        VehicleData()
                        Station.WaitPage(PAG.R00)
                        Station.WaitPage(PAG.ESI, 30)
                        Assert.Equal(0.45, wRecupero.gsngRefrigeranteRecuperato, 3)
                        Assert.Equal(15, wScaricoOlio.gsngOlioRecuperato, 3)
                        Station.Press(Keys.Enter) ' print; the air purge then ends the page
                        Station.WaitPage(PAG.STBY, 20)
                        ' Recovered 0.450 and 15 of oil; nothing charged and no vacuum.
                        Assert.EndsWith(";0.450;;15;;;1", Station.LastReportRow())
                        ' Traced: tank 8 + 0.45 = 8.45, drain 40 + 15 = 55, vehicle emptied to 0.
                        Assert.Equal(8.45, Station.SensorValue("tank_weight"), 3)
                        Assert.Equal(55, Station.SensorValue("oil_out"), 3)
                        Assert.Equal(0, Station.SensorValue("vehicle_refrigerant"), 3)
                    End Sub)
    End Sub

    ' An amount typed into a page's edit box (gCtl index), then confirmed with OK.
    Private Shared Sub Amount(ByVal button As Keys, ByVal box As Integer, ByVal value As String)
        ' The key selects the amount, its text is written straight into the edit box at index box,
        ' and Enter confirms it. The indices depend on the page: C00 uses 14, 16 and 20, A00 uses
        ' 16, 18 and 24.
        Station.Press(button)
        gCtl.Ctl(box).ctl.Text = value
        Station.Press(Keys.Enter)
    End Sub

    <Fact>
    Public Sub P04_Charge_injects_oil_and_dye_and_charges_the_amount_entered()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("low_pressure", "0")
                        Station.Sensor("vehicle_refrigerant", "0")
                        Station.Sensor("vehicle_oil", "0")
                        Station.Sensor("tank_weight", "9")
                        Station.Sensor("oil_in", "200")
                        Station.Sensor("dye", "100")
                        Station.Press(Keys.F5)
                        VehicleData()
                        Station.WaitPage(PAG.C00)
                        Station.Wait(Function() Station.Shown().Contains("Ok"))
                        Station.Press(Keys.D3)             ' HP+LP
                        ' 650 g, stored as 0.65.
                        Amount(Keys.D4, 14, "650")          ' refrigerant, g
                        Amount(Keys.D5, 16, "20")           ' oil
                        Amount(Keys.D7, 20, "6")            ' dye
                        Station.Press(Keys.Enter)           ' start
                        Station.WaitPage(PAG.ESI, 30)
                        Assert.Equal(0.65, wCarica.gsngRefrigeranteCaricato, 3)
                        PrintAndLeave()
                        Station.WaitPage(PAG.STBY)
                        ' Charged 0.650; the oil field is a whole number whose value is not
                        ' pinned.
                        Assert.Matches(";;0\.650;;\d+;;1$", Station.LastReportRow())
                        ' Tank 9 − 0.65 = 8.35 and vehicle 0 + 0.65; the oil and dye bottles both
                        ' went down.
                        Assert.Equal(8.35, Station.SensorValue("tank_weight"), 3)
                        Assert.Equal(0.65, Station.SensorValue("vehicle_refrigerant"), 3)
                        Assert.True(Station.SensorValue("oil_in") < 200 And Station.SensorValue("dye") < 100)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P01_Automatic_recovers_drains_evacuates_and_charges_what_A00_asks()
        Station.Run(Sub()
                        Station.Standby()
                        ' The run should recover 0.5 and 10 of oil, evacuate for the 20 min
                        ' entered with the leak test, and charge 0.7.
                        Station.Sensor("vehicle_refrigerant", "0.5")
                        Station.Sensor("vehicle_oil", "10")
                        Station.Sensor("low_pressure", "3")
                        Station.Sensor("leak_mbar", "0")
                        Station.Sensor("tank_weight", "9")
                        Station.Press(Keys.F2)
                        VehicleData()
                        Station.WaitPage(PAG.A00)
                        Station.Wait(Function() Station.Shown().Contains("Ok"))
                        Station.Press(Keys.D3)             ' HP+LP
                        Amount(Keys.D4, 16, "700")          ' refrigerant, g
                        Amount(Keys.D5, 18, "10")           ' oil
                        Amount(Keys.D8, 24, "20")           ' vacuum, min
                        Station.Press(Keys.Enter)           ' start
                        Station.WaitPage(PAG.R00)
                        ' All phases finish within 60 s.
                        Station.WaitPage(PAG.ESI, 60)
                        Assert.Equal(0.5, wRecupero.gsngRefrigeranteRecuperato, 3)
                        Assert.Equal(10, wScaricoOlio.gsngOlioRecuperato, 3)
                        Assert.Equal(0.7, wCarica.gsngRefrigeranteCaricato, 3)
                        ' The leak test both ran and passed.
                        Assert.True(wVacuum.gblnExecLeakTest And wVacuum.gblnEsitoLeakTest)
                        PrintAndLeave()
                        Station.WaitPage(PAG.STBY)
                        Assert.Matches(";0\.500;0\.700;10;\d+;20;1$", Station.LastReportRow())
                        ' Traced: tank 9 + 0.5 − 0.7 = 8.8; the vehicle, emptied by the recovery,
                        ' holds the 0.7 charged.
                        Assert.Equal(8.8, Station.SensorValue("tank_weight"), 3)
                        Assert.Equal(0.7, Station.SensorValue("vehicle_refrigerant"), 3)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P05_Flushing_cycles_refrigerant_through_the_system()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("vehicle_refrigerant", "0")
                        ' 30 of oil in the vehicle and 50 in the drain, with 9 in the tank.
                        Station.Sensor("vehicle_oil", "30")
                        Station.Sensor("oil_out", "50")
                        Station.Sensor("low_pressure", "0")
                        Station.Sensor("leak_mbar", "0")
                        Station.Sensor("tank_weight", "9")
                        ' Flushing is reached through the main menu's fourth entry, not from a
                        ' standby key.
                        Station.Press(Keys.F7)
                        Station.WaitPage(PAG.MENUMAIN)
                        Station.Press(Keys.D4)              ' Flushing
                        VehicleData()
                        Station.WaitPage(PAG.F00)
                        Station.Wait(Function() Station.Shown().Contains("Ok"))
                        Station.Press(Keys.Enter)           ' instructions read
                        Station.Wait(Function() Station.Shown().Contains("15"))
                        Station.Press(Keys.Enter)           ' vacuum time proposed
                        Station.WaitPage(PAG.ESI, 60)
                        PrintAndLeave()
                        Station.WaitPage(PAG.STBY)
                        ' Oil recovered 30 and the proposed 15 min of vacuum; no refrigerant
                        ' recovered or charged appears in the row.
                        Assert.EndsWith(";;;30;;15;1", Station.LastReportRow())
                        ' The tank is unchanged at 9, and the drain is 50 + 30 = 80.
                        Assert.Equal(9, Station.SensorValue("tank_weight"), 3)
                        Assert.Equal(80, Station.SensorValue("oil_out"), 3)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P03_Esc_at_the_vacuum_time_ends_the_vacuum_without_a_log_row()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("low_pressure", "0")
                        Dim rows = Station.ReportRows()
                        Station.Press(Keys.F4)
                        VehicleData()
                        Station.WaitPage(PAG.V00)
                        Station.Wait(Function() Station.Shown().Contains("15"))
                        ' Esc at the vacuum time prompt ends the procedure as a program abort.
                        Station.Press(Keys.Escape)
                        Station.Wait(Function() gblnMsgBoxView)
                        Assert.True(gblnAbortProc)          ' "cancelled (program)", as the page says
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.STBY)
                        ' The count is unchanged: this abort writes no log row, unlike the user
                        ' stop below.
                        Assert.Equal(rows, Station.ReportRows())
                    End Sub)
    End Sub

    <Fact>
    Public Sub P02_Stop_key_during_the_recovery_aborts_it_and_logs_what_was_recovered()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("vehicle_refrigerant", "0.8")
                        Station.Sensor("tank_weight", "8")
                        ' A 4-s transfer makes the recovery gradual, so F8 lands part way through.
                        Station.Sensor("transfer_seconds", "4")
                        Try
                            Station.Press(Keys.F3)
                            VehicleData()
                            Station.WaitPage(PAG.R00)
                            ' Waits until more than 0.1 has moved before stopping.
                            Station.Wait(Function() wRecupero.gsngRefrigeranteRecuperato > 0.1)
                            Station.Press(Keys.F8)
                            Station.Wait(Function() gblnMsgBoxView)
                            Assert.True(gblnAbortUser)
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.STBY)
                        Finally
                            ' Transfer time goes back to 0 even if an assert above fails.
                            Station.Sensor("transfer_seconds", "0")
                        End Try
                        Dim recovered = wRecupero.gsngRefrigeranteRecuperato
                        ' Stopped part way: more than 0.1 and less than the full 0.8.
                        Assert.InRange(recovered, 0.1, 0.79)
                        ' The user abort still logs a row, with the recovered amount in
                        ' invariant-culture F3 and oil 0. For example, 0.35 gives ;0.350;;0;;;1.
                        Assert.EndsWith(String.Format(Globalization.CultureInfo.InvariantCulture, ";{0:F3};;0;;;1", recovered), Station.LastReportRow())
                        ' Tank and vehicle balance the amount recovered, to two decimals.
                        Assert.Equal(8 + recovered, Station.SensorValue("tank_weight"), 2)
                        Assert.Equal(0.8 - recovered, Station.SensorValue("vehicle_refrigerant"), 2)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Vehicle_data_refuses_a_16_character_VIN_when_the_VIN_module_is_on()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("low_pressure", "0")
                        gblnVinModuleEnable = True
                        Try
                            Station.Press(Keys.F4)
                            Station.WaitPage(PAG.IUP)
                            Station.Wait(Function() False, 3.5)
                            ' The first 16 characters of a 17-character VIN.
                            gCtl.Ctl(11).ctl.Text = "WF0XXXGCDX1234567".Substring(0, 16)
                            Station.Press(Keys.Enter)
                            Station.Wait(Function() False, 1)
                            Assert.Equal(PAG.IUP, gPag)
                            ' The refused VIN is still stored, all 16 characters of it.
                            Assert.Equal(16, gastrCliente(5).Length)
                            Assert.Equal(Drawing.Color.Red, gCtl.Ctl(10).ctl.ForeColor) ' the VIN label
                            ' Waits for the refusal message to close before typing again.
                            Station.Wait(Function() Not gblnMsgBoxView, 5)
                            gCtl.Ctl(11).ctl.Text = "WF0XXXGCDX1234567"
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.V00)
                            Assert.Equal("WF0XXXGCDX1234567", gastrCliente(5))
                            Station.Wait(Function() Station.Shown().Contains("15"))
                            ' Esc at the vacuum time and Esc on the message leave without a log
                            ' row, as in the Esc test above.
                            Station.Press(Keys.Escape)
                            Station.Wait(Function() gblnMsgBoxView)
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.STBY)
                        Finally
                            gblnVinModuleEnable = False
                        End Try
                    End Sub)
    End Sub
End Class
