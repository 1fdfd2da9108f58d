Imports System.Windows.Forms
Imports R1234YFapp
Imports StoreDataModule

' R04 Reprint of the last ticket: Functions › Print prints prnsaved.txt again (the results page keeps
' its ticket there while printing it); with no saved ticket it says so and prints nothing.
Public Class ReprintTests
    <Fact>
    Public Sub TheLastTicketIsPrintedAgain()
        Using u As New Unit()
            Pages.Boot(u)
            Pages.Open(modApp.PAG.MENUMAIN, modApp.PAG.MENUFUNCTIONS)
            Pages.Key(Keys.D6) ' print
            Assert.Equal("", Pages.Printed(u)) ' "no print available"

            Dim r As New ReportData With {.Vin = "ZFA31200000000002", .VehicleMake = "Fiat", .VehicleModel = "500", .RefrigerantRecovered = 0.38!}
            modStampa.prn_2FileEnabled(True) ' as the results page prints its ticket
            modStampa.prn_PrintSavedReport(r)
            modStampa.prn_2FileEnabled(False)
            Dim first As String = Pages.Printed(u)
            Assert.Contains("ZFA31200000000002", first)

            Pages.Key(Keys.D6)
            Dim tickets() As String = Pages.Printed(u).Split({"----- ticket "}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(2, tickets.Length)
            Assert.Equal(tickets(0).Substring(tickets(0).IndexOf(vbLf)), tickets(1).Substring(tickets(1).IndexOf(vbLf)))
        End Using
    End Sub
End Class
