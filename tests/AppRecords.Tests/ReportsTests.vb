Imports System.Windows.Forms
Imports R1234YFapp

' R03 Reports menu over R1234YFreports.csv (rows written by app_AggiornaReport when a procedure
' ends): view, print, export to \u\ on the SD card, delete; with no report, viewing says so and
' stays on the menu, and with no \u\ folder exporting does nothing.
Public Class ReportsTests
    <Fact>
    Public Sub R03_Reports_are_viewed_printed_exported_and_deleted()
        Station.Run(Sub()
                        Dim csv As String = Station.Host("NANDFlash/ac/R1234YFreports.csv")
                        Dim export As String = Station.Host("SDMemory/u")
                        IO.File.Delete(csv)
                        If IO.Directory.Exists(export) Then IO.Directory.Delete(export, True)
                        Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.MENUREPORTS)
                        Station.Press(Keys.D4) ' view
                        Assert.Equal(modApp.PAG.MENUREPORTS, modApp.gPag) ' "no report available"

                        Report(modApp.PAG.RECUPERO, "Fiat", "500", 0.45!)
                        Report(modApp.PAG.CARICA, "Fiat", "500", 0.4!)
                        Report(modApp.PAG.RECUPERO, "Ford", "Focus", 0.52!)
                        Assert.Equal(3, Station.ReportRows())

                        Station.Press(Keys.D4)
                        Station.WaitPage(modApp.PAG.U64)
                        Assert.Contains(uReports.lstReports.Items.Cast(Of Object), Function(i) i.ToString().Contains("0.520 kg"))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(modApp.PAG.MENUREPORTS)

                        Dim mark As Integer = Station.Printed().Length
                        Station.Press(Keys.D3) ' print
                        Station.Press(Keys.Enter)
                        Dim printed As String = Pages.PrintedSince(mark)
                        Assert.Contains("0.970 kg", printed) ' recovered in all
                        Assert.Contains("0.400 kg", printed) ' charged in all

                        Station.Press(Keys.D1) ' export: no \u\ on the card
                        Assert.False(IO.Directory.Exists(export))
                        IO.Directory.CreateDirectory(export)
                        Station.Press(Keys.D1)
                        Station.Press(Keys.Enter)
                        Assert.Equal(IO.File.ReadAllText(csv), IO.File.ReadAllText(IO.Path.Combine(export, "R1234YFreports.csv")))

                        Station.Press(Keys.D2) ' delete
                        Station.Press(Keys.Enter)
                        Assert.False(IO.File.Exists(csv))
                    End Sub)
    End Sub

    ''' <summary>The row a finished procedure adds for the vehicle.</summary>
    Private Shared Sub Report(ByVal proc As modApp.PAG, ByVal make As String, ByVal model As String, ByVal kg As Single)
        modDb.gastrCliente(1) = make
        modDb.gastrCliente(2) = model
        wRecupero.gsngRefrigeranteRecuperato = If(proc = modApp.PAG.RECUPERO, kg, 0)
        wCarica.gsngRefrigeranteCaricato = If(proc = modApp.PAG.CARICA, kg, 0)
        modApp.app_AggiornaReport(proc)
    End Sub
End Class
