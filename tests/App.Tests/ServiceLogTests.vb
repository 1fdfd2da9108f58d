Imports R1234YFapp

' R02: the row app_AggiornaReport appends to R1234YFreports.csv when a procedure returns to standby.
Public Class ServiceLogTests

    <Fact>
    Public Sub R02_Row_holds_vehicle_amounts_and_refrigerant_type()
        Station.Run(Sub()
                        gastrCliente(1) = "Fiat" : gastrCliente(2) = "500" : gastrCliente(3) = "AB123CD" : gastrCliente(4) = "12000"
                        wRecupero.gsngRefrigeranteRecuperato = 0.512
                        wCarica.gsngRefrigeranteCaricato = 650          ' grams: over the tank's capacity, read as g
                        wScaricoOlio.gsngOlioRecuperato = 11.6
                        wCarica.gsngOlioCaricato = 20
                        wVacuum.gsngTempoVuoto = 25
                        gblnRefrigerantType = True
                        app_AggiornaReport(PAG.AUTOMATICA)
                        ' Splitting on semicolons gives 13 fields: serial number, date, one field
                        ' left unchecked, then the ten values from f(3) on.
                        Dim f = Station.LastReportRow().Split(";"c)
                        Assert.Equal(13, f.Length)
                        Assert.Equal(gstrSerialNumber, f(0))
                        Assert.Matches("^\d{4}/\d{2}/\d{2}$", f(1))
                        ' The oil's 11.6 appears as 12, so it is rounded to a whole number; the
                        ' charged 650 appears as 0.650, three decimals after dividing by 1000;
                        ' True refrigerant type gives the closing 1.
                        Assert.Equal({"Fiat", "500", "AB123CD", "12000", "0.512", "0.650", "12", "20", "25", "1"}, f.Skip(3).ToArray())
                    End Sub)
    End Sub

    <Fact>
    Public Sub R02_An_aborted_charge_that_moved_nothing_writes_no_row()
        Station.Run(Sub()
                        Dim rows = Station.ReportRows()
                        wCarica.gsngRefrigeranteCaricato = 0
                        ' An aborted charge that moved zero refrigerant leaves the row count as it
                        ' was; with 0.3 moved, the same call adds exactly one row.
                        app_AggiornaReport(PAG.CARICA, True)
                        Assert.Equal(rows, Station.ReportRows())
                        wCarica.gsngRefrigeranteCaricato = 0.3
                        app_AggiornaReport(PAG.CARICA, True)
                        Assert.Equal(rows + 1, Station.ReportRows())
                        ' The charged amount fills its own field with three decimals while its
                        ' neighbouring fields stay empty.
                        Assert.Contains(";;0.300;;", Station.LastReportRow())
                    End Sub)
    End Sub
End Class
