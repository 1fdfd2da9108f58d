Imports System.Windows.Forms
Imports R1234YFapp

' Production pages (V13, V14, V16): the production menu behind its password, the module tests and the
' production test sequence to its printed report.
Public Class ProductionTests

    ' A module test from the Production menu: its question(s) answered OK until it reports, then OK back.
    Private Shared Sub Module_(ByVal place As Integer, ByVal page As PAG, ByVal done As String, ByVal ParamArray questions() As String)
        Pick(place)
        Station.WaitPage(page)
        For Each q In questions
            WaitText(q, 30)
            Station.Wait(Function() False, 0.5)
            Station.Press(Keys.Enter)
        Next
        WaitText(done, 40)
        Station.Press(Keys.Enter)
        Station.WaitPage(PAG.MENUPRODUCTION)
    End Sub

    ' V14 The single module tests from Production, each through the I/O board's answers to its report.
    <Fact>
    Public Sub V14_ModuleTests()
        Station.Run(Sub()
                        Station.Sensor("phase_seconds", "0.5")
                        Station.Sensor("transfer_seconds", "1")
                        ProductionMenu()
                        Module_(3, PAG.S50, "Test elio completato", "OK per Continuare")
                        Module_(7, PAG.HT0, "HP pressure test completato", "HP Pressure Test", "switch")
                        Assert.Equal(0, Station.SensorValue("high_pressure"), 2)
                        Module_(12, PAG.VU0, "Procedura completata", "Inizio procedura", "Procedura completata")
                        Module_(16, PAG.VDAPRESSURETEST, "Procedura completata", "Press OK to open", "Press OK to vent")
                        Module_(19, PAG.OILINJECTTEST, "Procedura completata", "Oil Inject Test", "Verify all inject", "Oil Inject 1", "Oil Inject 2", "Dye")
                        Dim oil As Double = Station.SensorValue("oil_out"), tank As Double = Station.SensorValue("tank_weight")
                        Pick(9) ' drain-oil test (wCollaudi)
                        Station.WaitPage(PAG.CF0)
                        For Each q In {"Premere OK per eseguire", "OK per Continuare ESC", "Test Drain Oil completed"}
                            WaitText(q, 30)
                            Station.Wait(Function() False, 0.5)
                            Station.Press(Keys.Enter)
                        Next
                        Station.WaitPage(PAG.MENUPRODUCTION, 30)
                        Assert.Equal(oil + 20, Station.SensorValue("oil_out"), 2)
                        Pick(11) ' charge test
                        Station.WaitPage(PAG.CF0)
                        For Each q In {"Premere OK per eseguire", "OK per Continuare", "Test carica completato"}
                            WaitText(q, 30)
                            Station.Wait(Function() False, 0.5)
                            Station.Press(Keys.Enter)
                        Next
                        Station.WaitPage(PAG.MENUPRODUCTION, 30)
                        Assert.Equal(tank - 0.5, Station.SensorValue("tank_weight"), 2)
                        Station.Sensor("tank_weight", CStr(tank))
                        Pick(18) ' output step test: the page steps the outputs itself
                        Station.WaitPage(PAG.CF0)
                        For Each q In {"Premere OK per eseguire", "OK per Continuare ESC"}
                            WaitText(q, 30)
                            Station.Wait(Function() False, 0.5)
                            Station.Press(Keys.Enter)
                        Next
                        Station.WaitPage(PAG.MENUPRODUCTION, 60)
                        ' A switch that never opens: the HP test is refused (cancelled by the program).
                        Station.Sensor("hp_switch", "0")
                        Module_(7, PAG.HT0, "Procedura annullata", "HP Pressure Test")
                        Station.Sensor("hp_switch", "1")
                        Station.Sensor("high_pressure", "0")
                    End Sub)
    End Sub
End Class
