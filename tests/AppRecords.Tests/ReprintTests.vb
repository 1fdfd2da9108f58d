Imports System.Windows.Forms
Imports R1234YFapp
Imports StoreDataModule

' R04 Reprint of the last ticket: Functions › Print prints prnsaved.txt again (the results page keeps
' its ticket there while printing it); with no saved ticket it says so and prints nothing.
Public Class ReprintTests
    <Fact>
    Public Sub R04_The_last_ticket_is_printed_again()
        Station.Run(Sub()
                        IO.File.Delete(Station.Host("NANDFlash/ac/prnsaved.txt"))
                        Pages.Open(modApp.PAG.MENUMAIN, modApp.PAG.MENUFUNCTIONS)
                        Dim mark As Integer = Station.Printed().Length
                        Station.Press(Keys.D6) ' print
                        Assert.Equal("", Pages.PrintedSince(mark)) ' "no print available"

                        Dim r As New ReportData With {.Vin = "ZFA31200000000002", .VehicleMake = "Fiat", .VehicleModel = "500", .RefrigerantRecovered = 0.38!}
                        modStampa.prn_2FileEnabled(True) ' as the results page prints its ticket
                        modStampa.prn_PrintSavedReport(r)
                        modStampa.prn_2FileEnabled(False)
                        Assert.Contains("ZFA31200000000002", Pages.PrintedSince(mark))

                        Station.Press(Keys.D6)
                        Dim tickets() As String = Pages.PrintedSince(mark).Split({"----- ticket "}, StringSplitOptions.RemoveEmptyEntries)
                        Assert.Equal(2, tickets.Length)
                        Assert.Equal(tickets(0).Substring(tickets(0).IndexOf(vbLf)), tickets(1).Substring(tickets(1).IndexOf(vbLf)))
                    End Sub)
    End Sub
End Class
