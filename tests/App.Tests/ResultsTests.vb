Imports System.Windows.Forms
Imports R1234YFapp

' R01: the results page and its ticket. OK prints the ticket (printer and prnsaved.txt); Esc only saves
' it to prnsaved.txt and leaves.
Public Class ResultsTests

    <Fact>
    Public Sub R01_Esc_on_the_results_saves_the_ticket_without_printing()
        Station.Run(Sub()
                        Station.Standby()
                        Station.Sensor("low_pressure", "0")
                        Station.Press(Keys.F4)
                        Station.WaitPage(PAG.IUP)
                        Station.Wait(Function() False, 3.5)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.V00)
                        Station.Wait(Function() Station.Shown().Contains("15"))
                        gCtl.Ctl(4).ctl.Text = "30"          ' the vacuum time typed
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() gblnMsgBoxView)
                        Station.Press(Keys.Escape)           ' no leak test
                        Station.WaitPage(PAG.ESI, 30)
                        Dim printed = Station.Printed()
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.STBY)
                        Assert.Equal(printed, Station.Printed())
                        Dim saved = IO.File.ReadAllText(Station.Host("NANDFlash/ac/prnsaved.txt"))
                        Assert.Contains("30:00 min", saved)
                        Assert.Contains(lng_Gets(IDS.Tempo_di_vuoto), saved) ' the vacuum's last reading left the labels alone
                        Assert.Contains(lng_Gets(IDS.non_eseguito), saved)
                        Assert.EndsWith(";;;;;30;1", Station.LastReportRow())
                    End Sub)
    End Sub
End Class
