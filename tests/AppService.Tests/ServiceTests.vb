Imports System.Windows.Forms
Imports R1234YFapp

' Service pages (V01, V03-V12, V15, V17, V18), reached from the menus with the keypad.
Public Class ServiceTests

    ' V01: Settings › Service asks for the service password; a wrong one goes back to the menu, the right
    ' one opens the Service menu, and Service › Production asks for the production password.
    <Fact>
    Public Sub V01_ServiceAndProductionPasswords()
        Station.Run(Sub()
                        Menu(0, 0)
                        Typed("SRV_PASX")
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSETUP, gPag)
                        Pick(0)
                        Typed("SRV_PASS")
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(0)
                        Typed("SRV_PASS")
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSERVICE, gPag)
                        Pick(0)
                        Typed("PRD_PASS")
                        Station.WaitPage(PAG.MENUPRODUCTION)
                    End Sub)
    End Sub

    Private Shared Function Board(ByVal key As String) As String
        For Each l In IO.File.ReadAllLines(Station.Host("board.txt"))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
        Next
        Return ""
    End Function

    ' V03 Set UL: the sample weight (10 kg) on the tank scale; a rise of 5 kg is the wrong weight and is
    ' refused; 10.4 kg gives the pot 128 x 10 / 10.4, saved with the calibrated flag.
    <Fact>
    Public Sub V03_SetULTakesTheSampleWeight()
        Station.Run(Sub()
                        Station.Sensor("tank_weight", "10")
                        ServiceMenu()
                        Pick(15)
                        Station.WaitPage(PAG.UL0)
                        WaitText("UL sample weight")
                        Station.Sensor("tank_weight", "15")
                        Station.Press(Keys.Enter)
                        WaitText("Wrong UL sample weight")
                        Station.Press(Keys.Enter)
                        WaitText("Procedura annullata")
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Station.Sensor("tank_weight", "10")
                        Pick(15)
                        Station.WaitPage(PAG.UL0)
                        WaitText("UL sample weight")
                        Station.Sensor("tank_weight", "20.4")
                        Station.Press(Keys.Enter)
                        WaitText("Salvare il valore del UL")
                        Station.Press(Keys.Enter)
                        WaitText("Procedura completata")
                        Assert.Equal("123", Board("eeprom_dp_1"))
                        Assert.Equal("1", Board("eeprom_dp_2"))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Station.Sensor("tank_weight", "10")
                    End Sub)
    End Sub

    ' V03 Set tank tare: automatic mode with refrigerant in the tank is refused (scale error); manual mode
    ' stores the tare typed in (wSetTankTare TXTTARE = 1) as setup value fTankTare.
    <Fact>
    Public Sub V03_TankTare()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(13)
                        Station.WaitPage(PAG.TT0)
                        WaitText("Modalita automatica?")
                        Station.Press(Keys.Enter)
                        WaitText("Controllare che non ci sia refrigerante")
                        Station.Press(Keys.Enter)
                        WaitText("Scale Error")
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(13)
                        Station.WaitPage(PAG.TT0)
                        WaitText("Modalita automatica?")
                        Station.Press(Keys.Escape)
                        Station.Wait(Function() gCtl.Ctl(1).ctl.Visible)
                        Entered(1, "12.500")
                        WaitText("Procedura completata")
                        Assert.Contains("fTankTare=12.50", IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YF_values.ini")))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                    End Sub)
    End Sub

    ' V04 Service › Configurations: a row tapped, OK turns it on or off, in the setup values at once.
    <Fact>
    Public Sub V04_ConfigurationsToggleARow()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(2)
                        Station.WaitPage(PAG.I80)
                        Station.Wait(Function() False, 1)
                        TapRow(4)
                        Station.Press(Keys.Enter)
                        Assert.True(Station.Wait(Function() Values().Contains("bChargeMax15Bar=1.00"), 5))
                        Assert.True(gblnChargeMax15Bar)
                        Station.Press(Keys.Enter)
                        Assert.True(Station.Wait(Function() Values().Contains("bChargeMax15Bar=0.00"), 5))
                        Assert.False(gblnChargeMax15Bar)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                    End Sub)
    End Sub

    ' V05 Service vacuum: with the circuit under pressure the board asks to retry; once it is let down the
    ' pump runs its time and the circuit ends under vacuum.
    <Fact>
    Public Sub V05_ServiceVacuum()
        Station.Run(Sub()
                        Station.Sensor("low_pressure", "2")
                        ServiceMenu()
                        Pick(3)
                        Station.WaitPage(PAG.SV0)
                        WaitText("Pressione troppo alta")
                        Station.Sensor("low_pressure", "0")
                        Station.Press(Keys.Enter)
                        WaitText("Procedura completata", 30)
                        Assert.True(Station.SensorValue("low_pressure") < -0.9)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Station.Sensor("low_pressure", "0")
                    End Sub)
    End Sub

    ' V05 Service leak test: too little refrigerant in the tank is refused (retry?); with enough, the test
    ' runs its time (fTimeLeakTest) and completes.
    <Fact>
    Public Sub V05_ServiceLeakTest()
        Station.Run(Sub()
                        Station.Sensor("tank_weight", "0.5")
                        ServiceMenu()
                        Pick(4)
                        Station.WaitPage(PAG.SL0)
                        WaitText("Scollegare")
                        Station.Press(Keys.Enter)
                        WaitText("Refrigerante insuff")
                        Station.Sensor("tank_weight", "10")
                        Station.Press(Keys.Enter)
                        WaitText("Premere OK per confermare", 30)
                        Station.Press(Keys.Enter)
                        WaitText("Procedura completata")
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                    End Sub)
    End Sub

    ' V06 Input, output and keypad tests: the input test shows the tank scale as the board reads it; the
    ' output test switches a relay tapped on; the keypad test marks the key pressed, Esc twice leaves.
    <Fact>
    Public Sub V06_InputOutputAndKeypadTests()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(5)
                        Station.WaitPage(PAG.INTEST)
                        Station.Sensor("tank_weight", "12.5")
                        Assert.True(Station.Wait(Function() CStr(Row(GetType(wTestIn), 0).dat).Contains("12.5"), 5))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Station.Sensor("tank_weight", "10")
                        Pick(6)
                        Station.WaitPage(PAG.OUTTEST)
                        Station.Wait(Function() False, 1)
                        TapRow(3)
                        Station.Press(Keys.Enter)
                        Assert.Equal(1, Row(GetType(wTestOut), 3).intdat)
                        Assert.False(gblnMsgBoxView) ' no relay error
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(7)
                        Station.WaitPage(PAG.KEYPAD)
                        Station.Press(Keys.D5)
                        Dim lblKey As Control = CType(GetType(uKeypad).GetField("lblKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Control)
                        Assert.Equal("5", lblKey.Text)
                        Station.Press(Keys.Escape)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                    End Sub)
    End Sub

    ' V07 Service › Display pressures and Functions › Snapshot (a channel switched on): the readings follow
    ' the sensor file.
    <Fact>
    Public Sub V07_LiveDisplaysFollowTheSensors()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(17)
                        Station.WaitPage(PAG.SERVICEDISPLAY)
                        Station.Sensor("high_pressure", "8.5")
                        Assert.True(Station.Wait(Function() Shows(GetType(wServiceDisplay), ADCVAL.P4_HP).Contains("8.5"), 20), Shows(GetType(wServiceDisplay), ADCVAL.P4_HP))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Station.Sensor("high_pressure", "0")
                        Menu(1, 3)
                        Station.WaitPage(PAG.SNAPSHOT)
                        Station.Wait(Function() False, 1)
                        TapRow(3) ' tank pressure, switched on
                        Station.Press(Keys.Enter)
                        Station.Sensor("tank_pressure", "7.5")
                        Assert.True(Station.Wait(Function() Shows(GetType(wSnapshot), ADCVAL.P3_BOMBOLA).Contains("7.5"), 20), Shows(GetType(wSnapshot), ADCVAL.P3_BOMBOLA))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUFUNCTIONS)
                        Station.Sensor("tank_pressure", "6")
                    End Sub)
    End Sub

    ' V08 Gas analyser (once the internal identifier is on in Configurations): the identifier's model,
    ' its system check; with no identifier on the port the page says so.
    <Fact>
    Public Sub V08_GasAnalyser()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(2)
                        Station.WaitPage(PAG.I80)
                        Station.Wait(Function() False, 1)
                        TapRow(0)
                        Station.Press(Keys.Enter)
                        Assert.True(gblnGasAnalyser)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Try
                            Pick(8)
                            Station.WaitPage(PAG.GASANALYSER)
                            Assert.True(Station.Wait(Function() CStr(Row(GetType(wGasAnalyser), 0).dat) = "VDA EU", 5))
                            TapRow(1)
                            Station.Press(Keys.Enter)
                            Assert.True(Station.Wait(Function() CStr(Row(GetType(wGasAnalyser), 1).app) = "ACK", 5))
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUSERVICE)
                            Station.Sensor("ri_connected", "0")
                            Pick(8)
                            Station.WaitPage(PAG.GASANALYSER)
                            WaitText("Errore")
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUSERVICE)
                        Finally
                            Station.Sensor("ri_connected", "1")
                            Pick(2)
                            Station.WaitPage(PAG.I80)
                            Station.Wait(Function() False, 1)
                            TapRow(0)
                            Station.Press(Keys.Enter)
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.MENUSERVICE)
                        End Try
                    End Sub)
    End Sub

    ' V09 Service › Install routine: EULA, units, date and time, the install validation, the tank fill
    ' level, then the tank refill from a source bottle (2 kg) and back to the Service menu.
    <Fact>
    Public Sub V09_InstallRoutine()
        Station.Run(Sub()
                        Station.Sensor("install_seconds", "1")
                        Station.Sensor("refill_rate", "2")
                        Station.Sensor("tank_weight", "10")
                        ServiceMenu()
                        Pick(9)
                        Station.WaitPage(PAG.INITPAGE)
                        Station.Wait(Function() False, 1)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.I30)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.I20)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.INSTALLVALIDATION)
                        WaitText("Connect both service hoses")
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.ADJUST_TANKFILL, 30)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.U30)
                        WaitText("Connect source tank")
                        Station.Press(Keys.Enter)
                        Typed("02.000")
                        WaitText("Close LS coupler valve", 30)
                        Station.Press(Keys.Enter)
                        WaitText("Riempimento bombola completato", 30)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Assert.Equal(12, Station.SensorValue("tank_weight"), 2)
                        Station.Sensor("tank_weight", "10")
                    End Sub)
    End Sub

    ' V10 Maintenance counters: from Production, F7 sets a counter (compressor run time) and OK resets it;
    ' from Service the list is read-only and OK changes nothing.
    <Fact>
    Public Sub V10_MaintenanceCounters()
        Station.Run(Sub()
                        ProductionMenu()
                        Pick(20)
                        Station.WaitPage(PAG.COUNTERS)
                        Station.Wait(Function() False, 1)
                        Station.Press(Keys.F7)
                        Typed("123")
                        Assert.True(Station.Wait(Function() Values().Contains("fCompressorRunTime=123.00"), 5))
                        Station.Wait(Function() Not gblnMsgBoxView, 5)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(11)
                        Station.WaitPage(PAG.COUNTERS)
                        Station.Wait(Function() False, 1)
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() False, 1)
                        Assert.Contains("fCompressorRunTime=123.00", Values())
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(0)
                        Typed("PRD_PASS")
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        Pick(20)
                        Station.WaitPage(PAG.COUNTERS)
                        Station.Wait(Function() False, 1)
                        Station.Press(Keys.Enter)
                        Assert.True(Station.Wait(Function() Values().Contains("fCompressorRunTime=0.00"), 5))
                        Station.Wait(Function() Not gblnMsgBoxView, 5)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                    End Sub)
    End Sub

    ' V11 Prepare to ship: Esc at the question leaves the unit as it is; OK resets the counters, keeps the
    ' settings as shipped (.fs), sets the unit status to EULA (registration is asked again at the next
    ' start) and locks standby in ship mode.
    <Fact>
    Public Sub V11_PrepareToShip()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(16)
                        WaitText("Ship Mode")
                        Station.Press(Keys.Escape)
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSERVICE, gPag)
                        Assert.False(gblnShipMode)
                        Try
                            Pick(16)
                            WaitText("Ship Mode")
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.STBY)
                            Assert.True(gblnShipMode)
                            Assert.Contains("Unitstatus = " & CInt(GUNITSTATUS.EULA), IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YFapp.ini")))
                            Assert.True(IO.File.Exists(Station.Host("NANDFlash/ac/R1234YF_values.fs")))
                            Assert.True(IO.File.Exists(Station.Host("NANDFlash/ac/R1234YF_gz.fs")))
                            Assert.Contains("fCompressorRunTime=0.00", Values())
                        Finally
                            ' As after the restart the unit needs: the shared station goes on as a user's unit.
                            gblnShipMode = False
                            gUS = GUNITSTATUS.USER
                            gauIni(GINIKEY.UNITSTATUS).Val = CStr(gUS)
                            app_IniWriteVal(GINIKEY.UNITSTATUS)
                        End Try
                    End Sub)
    End Sub

    ' V12 Factory setting: without the factory files the page says so and offers only Esc; with them
    ' (as prepare-to-ship leaves them) OK puts the setup values and calibrations back, keeps the checksum
    ' of the calibrations and asks for a restart (standby locked).
    <Fact>
    Public Sub V12_FactorySetting()
        Station.Run(Sub()
                        Dim fs As String = Station.Host("NANDFlash/ac/R1234YF_values.fs"), gzfs As String = Station.Host("NANDFlash/ac/R1234YF_gz.fs")
                        Dim gz As String = Station.Host("NANDFlash/ac/R1234YF_gz.ini")
                        IO.File.Delete(fs)
                        IO.File.Delete(gzfs)
                        ServiceMenu()
                        Pick(21)
                        WaitText("No Factory")
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() False, 1)
                        Assert.True(gblnMsgBoxView) ' OK is not offered
                        Station.Press(Keys.Escape)
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSERVICE, gPag)
                        IO.File.Copy(Station.Host("NANDFlash/ac/R1234YF_values.ini"), fs)
                        IO.File.Copy(gz, gzfs)
                        IO.File.AppendAllText(gz, "B2_OLIOIN=-3;0.02" & vbCrLf)
                        Try
                            Pick(21)
                            WaitText("Reset INI Files")
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.STBY)
                            Assert.Equal(IO.File.ReadAllText(gzfs), IO.File.ReadAllText(gz))
                            Assert.Equal(app_FileChksum("\NANDFlash\ac\R1234YF_gz.ini").ToString(), gauIni(INISETTINGS.CHECKSUM).Val)
                            Assert.True(gblnTUVShutdown)
                        Finally
                            gblnTUVShutdown = False ' as after the restart the unit asks for
                        End Try
                    End Sub)
    End Sub
End Class
