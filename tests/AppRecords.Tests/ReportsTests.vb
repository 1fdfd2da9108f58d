Imports System.Windows.Forms
Imports R1234YFapp

' R03 Reports menu over R1234YFreports.csv (rows written by app_AggiornaReport when a procedure
' ends): view, print, export to \u\ on the SD card, delete; with no report, viewing says so and
' stays on the menu, and with no \u\ folder exporting does nothing.
Public Class ReportsTests
    <Fact>
    Public Sub ReportsAreViewedPrintedExportedAndDeleted()
        Using u As New Unit()
            Pages.Boot(u)
            Dim csv As String = u.Host("NANDFlash/ac/R1234YFreports.csv")
            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.MENUREPORTS)
            Pages.Key(Keys.D4) ' view
            Assert.Equal(modApp.PAG.MENUREPORTS, modApp.gPag) ' "no report available"

            Report(modApp.PAG.RECUPERO, "Fiat", "500", 0.45!)
            Report(modApp.PAG.CARICA, "Fiat", "500", 0.4!)
            Report(modApp.PAG.RECUPERO, "Ford", "Focus", 0.52!)
            Assert.Equal(3, IO.File.ReadAllLines(csv).Length)

            Pages.Key(Keys.D4)
            Assert.Equal(modApp.PAG.U64, modApp.gPag)
            Assert.Contains(uReports.lstReports.Items.Cast(Of Object), Function(i) i.ToString().Contains("0.520 kg"))
            Pages.Key(Keys.Escape)
            Assert.Equal(modApp.PAG.MENUREPORTS, modApp.gPag)

            Pages.Key(Keys.D3) ' print
            Pages.Key(Keys.Enter)
            Dim printed As String = Pages.Printed(u)
            Assert.Contains("0.970 kg", printed) ' recovered in all
            Assert.Contains("0.400 kg", printed) ' charged in all

            Pages.Key(Keys.D1) ' export: no \u\ on the card
            Assert.False(IO.File.Exists(u.Host("SDMemory/u/R1234YFreports.csv")))
            IO.Directory.CreateDirectory(u.Host("SDMemory/u"))
            Pages.Key(Keys.D1)
            Pages.Key(Keys.Enter)
            Assert.Equal(IO.File.ReadAllText(csv), IO.File.ReadAllText(u.Host("SDMemory/u/R1234YFreports.csv")))

            Pages.Key(Keys.D2) ' delete
            Pages.Key(Keys.Enter)
            Assert.False(IO.File.Exists(csv))
        End Using
    End Sub

    ''' <summary>The row a finished procedure adds for the vehicle.</summary>
    Private Sub Report(ByVal proc As modApp.PAG, ByVal make As String, ByVal model As String, ByVal kg As Single)
        modDb.gastrCliente(1) = make
        modDb.gastrCliente(2) = model
        wRecupero.gsngRefrigeranteRecuperato = If(proc = modApp.PAG.RECUPERO, kg, 0)
        wCarica.gsngRefrigeranteCaricato = If(proc = modApp.PAG.CARICA, kg, 0)
        modApp.app_AggiornaReport(proc)
    End Sub
End Class
