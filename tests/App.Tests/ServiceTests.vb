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
End Class
