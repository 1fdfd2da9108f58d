Imports System.Windows.Forms
Imports R1234YFapp

' P06-P12: the vehicle data step, the VDA charge test and the station's service procedures, from the
' standby keys through the menus and the pages' automata, with the I/O board stand-in playing the unit.
Public Class ProcedureMaintenanceTests

    ' The message box the page shows (title and body).
    Private Shared Function Msg() As String
        ' Joins the title and body with a line feed, but only while gblnMsgBoxView is set. With no
        ' box up it returns an empty string, so WaitMsg's Contains check keeps failing until a box
        ' appears.
        Return If(gblnMsgBoxView, fMain.lblMsgBox.Text & vbLf & fMain.lblMsgBox0.Text, "")
    End Function

    ''' <summary>
    ''' Polls until the shown message box contains part, and gives up after seconds (20 by default).
    ''' </summary>
    Private Shared Sub WaitMsg(ByVal part As String, Optional ByVal seconds As Double = 20)
        If Not Station.Wait(Function() Msg().Contains(part), seconds) Then
            ' On time-out the exception reports the page (gPag), the message text, what
            ' Station.Shown returns and, when Station.Thrown has entries, its last one. A failed
            ' test therefore shows which step it was stuck on.
            Throw New Exception("no message with '" & part & "' on " & gPag.ToString & "; message: " & Msg() & "; page: " & Station.Shown() &
                                If(Station.Thrown.Count > 0, vbLf & Station.Thrown(Station.Thrown.Count - 1).ToString, ""))
        End If
    End Sub

    ' Settings menu entry: its page of six (Right arrow) and its key.
    Private Shared Sub Settings(ByVal pages As Integer, ByVal entry As Keys)
        ' F7 opens the main menu and Enter its first entry, the setup menu. Each Right then turns
        ' one page, and entry is pressed on the page reached: Settings(2, Keys.D3) is the third
        ' entry of the third page.
        Station.Press(Keys.F7)
        Station.WaitPage(PAG.MENUMAIN)
        Station.Press(Keys.Enter)
        Station.WaitPage(PAG.MENUSETUP)
        For i = 1 To pages
            Station.Press(Keys.Right)
            ' A fixed half-second pause: the predicate never holds, so Wait runs its full time and
            ' each page turn takes effect before the next key.
            Station.Wait(Function() False, 0.5)
        Next
        Station.Press(entry)
    End Sub

    Private Shared Function Setup(ByVal id As IOSETUPVAL) As Single
        Dim v As Single, r As Integer
        ' The value comes back in v; r is not used.
        io_GetData(TYPEDATA.VALUE, id, v, r)
        Return v
    End Function

    <Fact>
    Public Sub P11_ReplaceFilter_takes_a_10_hex_digit_serial_and_restarts_the_filter_life()
        Station.Run(Sub()
                        Station.Standby()
                        ' The filter's clearing step is set to 0 seconds so the test does not wait
                        ' on it.
                        Station.Sensor("replacefilter_clearing_seconds", "0")
                        ' Presets the filter's life to 12.5, so the page shows 12.500 and the
                        ' later reset to 0 can be seen.
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fFilterWeight, 12.5F, -1)
                        Try
                            Settings(0, Keys.D5)
                            Station.WaitPage(PAG.U90)
                            WaitMsg("12.500")                 ' the filter's life so far
                            Station.Press(Keys.Enter)         ' replace it
                            WaitMsg(lng_Gets(IDS.Replace_Filter))
                            Station.Press(Keys.Enter)         ' replaced
                            Station.Wait(Function() Station.Shown().Contains(lng_Gets(IDS.Numero_seriale_filtro)))
                            ' The serial is written straight into the edit box's Text instead of
                            ' being typed key by key; each Enter then submits it.
                            Dim box = gCtl.Ctl(1).ctl        ' TXTSERIAL
                            ' Five digits, fewer than ten: refused as incomplete.
                            box.Text = "12345"
                            Station.Press(Keys.Enter)
                            WaitMsg(lng_Gets(IDS.Numero_seriale_non_completo))
                            Station.Press(Keys.Enter)         ' closes the message; the page still asks
                            ' Ten characters, but G is not a hex digit, so it gets the same
                            ' incomplete message rather than a separate one.
                            box.Text = "1A2B3C4D5G"
                            Station.Press(Keys.Enter)
                            WaitMsg(lng_Gets(IDS.Numero_seriale_non_completo))
                            Station.Press(Keys.Enter)
                            ' Neither refusal touched the filter's life, which is still 12.5.
                            Assert.Equal(12.5F, Setup(IOSETUPVAL.fFilterWeight))
                            ' Ten hex digits: accepted, and the page goes back to standby.
                            box.Text = "1A2B3C4D5E"
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.STBY)
                            ' The board keeps the serial as one number: &H1A2B << 24 Or &H3C4D5E
                            ' is &H1A2B3C4D5E, that is 112394521950, the ten digits read as hex.
                            Assert.Equal(&H1A2BL << 24 Or &H3C4D5EL, CLng(BoardValue("filter_serial")))
                            Assert.Equal(0.0F, Setup(IOSETUPVAL.fFilterWeight))
                            ' The reset is also written to the values file, with two decimals.
                            Assert.Contains("fFilterWeight=0.00", IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YF_values.ini")))
                            Assert.True(gblnTUVShutdown) ' the unit was to be turned off for the new filter
                        Finally
                            ' Cleared even when an assert fails, because the flag is a global that
                            ' later tests in the same run would otherwise see.
                            gblnTUVShutdown = False ' as after the restart
                        End Try
                    End Sub)
    End Sub

    <Fact>
    Public Sub P10_ChangeVacuumOil_shows_the_oil_life_and_restarts_it()
        Station.Run(Sub()
                        Station.Standby()
                        ' A one-second oil change and no clearing time keep the procedure short.
                        Station.Sensor("changeoil_seconds", "1")
                        Station.Sensor("changeoil_clearing_seconds", "0")
                        ' 135 minutes of oil life, which the page shows as 2 h 15 min (135 = 2 ×
                        ' 60 + 15).
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fVacuumOilTime, 135, -1)
                        Settings(0, Keys.D4)
                        Station.WaitPage(PAG.U80)
                        WaitMsg("2 " & lng_Gets(IDS.ore) & " 15 " & lng_Gets(IDS.min))
                        Station.Press(Keys.Escape)            ' not now: the procedure ends as an abort
                        WaitMsg(lng_Gets(IDS.Procedura_annullata))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        ' The abort left the oil life untouched.
                        Assert.Equal(135.0F, Setup(IOSETUPVAL.fVacuumOilTime))

                        ' Pressed straight from the setup menu, which is still on its first page,
                        ' so D4 reopens the oil page.
                        Station.Press(Keys.D4)
                        Station.WaitPage(PAG.U80)
                        WaitMsg(lng_Gets(IDS.Sostituire_l_olio_QUESTION))
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() Station.Shown().Contains("300"))   ' new oil: the pump's capacity
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() Station.Shown().Contains(lng_Gets(IDS.Aggiungere_olio_nella_pompa_fino_al_livello_corretto)))
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Procedura_completata))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        ' Completion resets the oil life to 0 and writes it to the values file.
                        Assert.Equal(0.0F, Setup(IOSETUPVAL.fVacuumOilTime))
                        Assert.Contains("fVacuumOilTime=0.00", IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YF_values.ini")))
                    End Sub)
    End Sub

    <Fact>
    Public Sub P09_TankRefill_fills_the_amount_entered_from_the_source_bottle()
        Station.Run(Sub()
                        Station.Standby()
                        ' Station tank at 8, source bottle at 10. The refill moves refrigerant
                        ' from the bottle into the tank at refill_rate.
                        Station.Sensor("tank_weight", "8")
                        Station.Sensor("source_tank", "10")
                        Station.Sensor("refill_rate", "1")
                        Station.Sensor("tankrefill_clearing_seconds", "0")
                        ' The replenished total before the refill, so the test can check it grows
                        ' by exactly the amount moved.
                        Dim before = Setup(IOSETUPVAL.fRefrigerant_Replenished)
                        Settings(1, Keys.D1)
                        Station.WaitPage(PAG.U30)
                        WaitMsg(lng_Gets(IDS.Connect_source_tank_to_fill_hose))
                        Station.Press(Keys.Enter)
                        ' The amount is asked in an input box; the test waits for it and then
                        ' writes the text box directly.
                        Station.Wait(Function() gblnInputBoxView)
                        txtMobInput.Text = Format(7.0F, "00.000") ' more than the fill limit (fAdjustFill, 5 kg): asked again
                        Station.Press(Keys.Enter)
                        ' Half a second with the input box still up is how the refusal of 7 shows.
                        Station.Wait(Function() False, 0.5)
                        Assert.True(gblnInputBoxView)
                        ' 2.5 is within the limit and is taken.
                        txtMobInput.Text = Format(2.5F, "00.000")
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Close_LS_coupler_valve_and_remove_LS_hose_from_source_tank))
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Riempimento_bombola_completato))
                        ' The completion message states the amount to three decimals.
                        Assert.Contains("2.500", Msg())
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                        ' Traced: tank 8 + 2.5 = 10.5, source 10 − 2.5 = 7.5, and the replenished
                        ' total rises by 2.5, each checked to three decimals.
                        Assert.Equal(10.5, Station.SensorValue("tank_weight"), 3)
                        Assert.Equal(7.5, Station.SensorValue("source_tank"), 3)
                        Assert.Equal(before + 2.5F, Setup(IOSETUPVAL.fRefrigerant_Replenished), 3)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P07_VDA_charge_test_charges_the_test_bottle_and_prints_its_ticket()
        Station.Run(Sub()
                        Station.Standby()
                        ' An empty vehicle (no pressure, no refrigerant) and 9 in the station
                        ' tank.
                        Station.Sensor("low_pressure", "0")
                        Station.Sensor("vehicle_refrigerant", "0")
                        Station.Sensor("tank_weight", "9")
                        ' a unit with the VDA charge test enabled (setup bEnableVDAChargeTest, read at boot)
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bEnableVDAChargeTest, 1, -1)
                        ' The global fed by that setup value is set directly as well. Finally
                        ' undoes both, so later tests see a unit without the VDA test.
                        gblnVDAChargeTest = True
                        Try
                            Station.Press(Keys.F7)
                            Station.WaitPage(PAG.MENUMAIN)
                            ' Functions menu, then its second page (Right plus the fixed
                            ' half-second pause), then its first entry.
                            Station.Press(Keys.D2)                ' Functions
                            Station.WaitPage(PAG.MENUFUNCTIONS)
                            Station.Press(Keys.Right)
                            Station.Wait(Function() False, 0.5)
                            Station.Press(Keys.D1)                ' VDA charge test
                            WaitMsg(lng_Gets(IDS.VDA_Charge_Test_only_EXCLAMATION))
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.C00)             ' no vehicle data
                            ' Entering the test sets bEnableVDATestBottle to 1; it is checked to
                            ' be back at 0 once the test ends.
                            Assert.Equal(1.0F, Setup(IOSETUPVAL.bEnableVDATestBottle))
                            Station.Wait(Function() Station.Shown().Contains("Ok"))
                            Station.Press(Keys.D3)                ' HP+LP
                            Station.Press(Keys.D4)                ' refrigerant, g
                            ' 500 g goes into the refrigerant box at index 14 of C00, the same
                            ' index the charge test in ProcedureTests uses.
                            gCtl.Ctl(14).ctl.Text = "500"
                            Station.Press(Keys.Enter)
                            Station.Press(Keys.Enter)             ' start
                            Station.WaitPage(PAG.ESI, 30)
                            Assert.Contains(lng_Gets(IDS.VDA_Test_Bottle), Station.Shown())
                            ' 500 g charged reads 0.5 here, so the result is kept in kg.
                            Assert.Equal(0.5, wCarica.gsngRefrigeranteCaricato, 3)
                            Station.Press(Keys.Enter)             ' print
                            ' The ticket is out once VDA_Test_Bottle_Si appears in
                            ' Station.Printed. The 2.5-s pause after it lets the results page
                            ' accept Esc.
                            Station.Wait(Function() Station.Printed().Contains(lng_Gets(IDS.VDA_Test_Bottle_Si)), 10)
                            Station.Wait(Function() False, 2.5)
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.STBY)
                            ' Line endings are normalised to LF first, so the check finds
                            ' VDA_Test_Bottle ending a line whichever ending the ticket uses.
                            Assert.Contains(lng_Gets(IDS.VDA_Test_Bottle) & vbLf, Station.Printed().Replace(vbCrLf, vbLf))
                            Assert.Equal(0.0F, Setup(IOSETUPVAL.bEnableVDATestBottle))
                            ' Tank 9 − 0.5 = 8.5.
                            Assert.Equal(8.5, Station.SensorValue("tank_weight"), 3)
                        Finally
                            gblnVDAChargeTest = False
                            io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bEnableVDAChargeTest, 0, -1)
                        End Try
                    End Sub)
    End Sub

    <Fact>
    Public Sub P08_HoseFlush_needs_room_in_the_tank_then_flushes()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("hoseflush_seconds", "1")
                        Station.Sensor("tank_pressure", "6")
                        Station.Sensor("tank_weight", "25")  ' above the tank's capacity (fTankCapacity, 20 kg)
                        modDb.gblnDbAutoSelected = True        ' a vehicle chosen from the database
                        ' Third page of the setup menu, third entry.
                        Settings(2, Keys.D3)
                        Station.WaitPage(PAG.HOSEFLUSH)
                        WaitMsg(lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves))
                        Station.Press(Keys.Enter)
                        ' With the tank over capacity, the flush stops with the tank-full error
                        ' and then offers to delete the vehicle data.
                        WaitMsg(lng_Gets(IDS.Errore_Bombola_Piena))
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Cancellare_dati_veicolo))
                        Station.Press(Keys.Enter)                ' OK: yes, delete the vehicle data
                        Station.WaitPage(PAG.MENUSETUP)
                        ' The flag is read, then cleared, before the assert, so a failing assert
                        ' still leaves no database selection for later tests.
                        Dim kept As Boolean = modDb.gblnDbAutoSelected
                        modDb.gblnDbAutoSelected = False
                        Assert.False(kept)

                        ' 10 leaves room in the tank, so the second attempt runs.
                        Station.Sensor("tank_weight", "10")
                        ' The setup menu is still on its third page, so D3 alone reopens the
                        ' flush.
                        Station.Press(Keys.D3)
                        Station.WaitPage(PAG.HOSEFLUSH)
                        WaitMsg(lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves))
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Flushing_Hoses_OK))
                        Station.Press(Keys.Enter)
                        WaitMsg(lng_Gets(IDS.Procedura_completata))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P12_ManualAirPurge_shows_the_air_in_the_tank_and_vents_it()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("tank_pressure", "6")
                        Station.Sensor("tank_temperature", "22")
                        ' How fast the air vents while the valve is open.
                        Station.Sensor("air_vent_per_second", "0.5")
                        Settings(1, Keys.D5)
                        Station.WaitPage(PAG.MANUALAIRPURGE)
                        ' 6 bar + 1.013 less R1234yf's 6.30 bar (absolute) at 22 degrees C
                        Station.Wait(Function() gauDat(0).s > 0, 5)
                        ' 6 + 1.013 − 6.30 = 0.713, which matches 0.71 at the two decimals
                        ' checked.
                        Assert.Equal(0.71, gauDat(0).s, 2)
                        Station.Press(Keys.Enter)                 ' valve open
                        ' Once Enter opens the valve, the button at index 11 reads Ok_OFF.
                        Assert.Equal(lng_Gets(IDS.Ok_OFF), gCtl.Ctl(11).ctl.Text)
                        ' Venting lowers the reading; getting below 0.2 within 5 s counts as
                        ' vented.
                        Station.Wait(Function() gauDat(0).s < 0.2, 5)
                        Assert.True(gauDat(0).s < 0.2)
                        Station.Press(Keys.Escape)                ' valve closed, page over
                        ' The Enter after Esc is what takes the page back to the setup menu.
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSETUP)
                    End Sub)
    End Sub

    <Fact>
    Public Sub P06_VehicleData_warns_of_the_ambient_and_takes_a_17_character_VIN()
        Station.Run(Sub()
                        Station.Standby()
                        ' At 5 °C ambient, the charge's vehicle data page warns that it is too
                        ' cold.
                        Station.Sensor("ambient_temperature", "5")
                        Station.Sensor("tank_weight", "10")
                        Station.Press(Keys.F5)                    ' charge: the vehicle data first
                        Station.WaitPage(PAG.IUP)
                        WaitMsg(lng_Gets(IDS.External_Temp_Too_Low_TITLE))
                        Station.Press(Keys.Escape)                ' stop: the procedure ends as an abort
                        WaitMsg(lng_Gets(IDS.Procedura_annullata))
                        Station.Press(Keys.Enter)
                        ' Aborting from the warning returns to standby, not to the charge.
                        Station.WaitPage(PAG.STBY)

                        Station.Sensor("ambient_temperature", "22")
                        ' With the VIN module on, the vehicle data page checks the VIN. Finally
                        ' turns the module off and returns to standby even if an assert fails.
                        gblnVinModuleEnable = True
                        Try
                            Station.Wait(Function() False, 1.5)
                            Station.Press(Keys.F5)
                            Station.WaitPage(PAG.IUP)
                            Station.Wait(Function() False, 3.5)   ' OK opens after its timer
                            gCtl.Ctl(11).ctl.Text = "WVWZZZ1JZ3W38675"  ' TXTVIN, 16 characters
                            Station.Press(Keys.Enter)
                            ' refused: the page stays, its VIN label in red (the 3-s message closes at the next reading)
                            Station.Wait(Function() False, 1)
                            ' Still on IUP a second later: the 16-character VIN did not move the
                            ' procedure on.
                            Assert.Equal(PAG.IUP, gPag)
                            Assert.Equal(Drawing.Color.Red, gCtl.Ctl(10).ctl.ForeColor)
                            gCtl.Ctl(11).ctl.Text = "WVWZZZ1JZ3W386752"
                            Station.Press(Keys.Enter)
                            ' Seventeen characters pass, the charge page opens, and the VIN is
                            ' stored in gastrCliente(5).
                            Station.WaitPage(PAG.C00)
                            Assert.Equal("WVWZZZ1JZ3W386752", gastrCliente(5))
                        Finally
                            gblnVinModuleEnable = False
                            Station.Standby()
                        End Try
                    End Sub)
    End Sub

    ''' <summary>
    ''' Looks up a key in the board's state file. The first line starting with key= gives the rest
    ''' of the line, trimmed; the = in the prefix stops a key from matching a longer key that begins
    ''' with it. A key that is not found gives an empty string.
    ''' </summary>
    Private Shared Function BoardValue(ByVal key As String) As String
        For Each l In IO.File.ReadAllLines(Station.Host("board.txt"))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1).Trim()
        Next
        Return ""
    End Function

    <Fact>
    Public Sub P11_rule_the_filter_serial_is_hex_digits()
        ' Lower-case letters count as hex, G does not, and an empty serial is not hex.
        Assert.True(wReplaceFilter.IsHex("1A2B3C4d5e"))
        Assert.False(wReplaceFilter.IsHex("1A2B3C4D5G"))
        Assert.False(wReplaceFilter.IsHex(""))
    End Sub

    <Fact>
    Public Sub P06_rule_the_VIN_has_17_characters()
        ' Only the length is tested here: 17 characters pass, while 16 and none fail.
        Assert.True(wIntroproc.IsVinValid("WVWZZZ1JZ3W386752"))
        Assert.False(wIntroproc.IsVinValid("WVWZZZ1JZ3W38675"))
        Assert.False(wIntroproc.IsVinValid(""))
    End Sub
End Class
