Imports System.Windows.Forms
Imports R1234YFapp
Imports StoreDataModule

' D04 Service history: records stored per VIN by the results page (wEsiti.StoreProcedureData), one
' printed, one deleted on its page, the rest deleted from the menu; deleting with no record does
' nothing.
Public Class ServiceHistoryTests
    <Fact>
    Public Sub D04_Records_are_printed_and_deleted()
        Station.Run(Sub()
                        DataStoreAccess.DataStoreEnabled = True ' the store data module (Service › Configurations)
                        Try
                            DataStoreAccess.DataStore.ClearVinEntries()
                            Store("WVWZZZ1KZAW000001", "Volkswagen", "Golf", 0.45!)
                            Store("ZFA31200000000002", "Fiat", "500", 0.38!)
                            Store("VF1AG000000000003", "Renault", "Clio", 0.41!)

                            Pages.Open(modApp.PAG.MENUSTOREDATA, modApp.PAG.PRINTDATA)
                            Dim mark As Integer = Station.Printed().Length
                            Station.Press(Keys.Enter)
                            Station.Press(Keys.Enter) ' "press OK to print"
                            Dim ticket As String = Pages.PrintedSince(mark)
                            Assert.Contains("VF1AG000000000003", ticket) ' the first VIN of the list
                            Assert.Contains("Renault", ticket)

                            Pages.Open(modApp.PAG.MENUSTOREDATA, modApp.PAG.DELETEDATA)
                            Station.Press(Keys.Enter)
                            Station.Press(Keys.Enter) ' "OK to continue"
                            Assert.Equal({"WVWZZZ1KZAW000001", "ZFA31200000000002"}, DataStoreAccess.DataStore.GetVinEntries())

                            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.MENUSTOREDATA)
                            Station.Press(Keys.D3) ' delete all records
                            Station.Press(Keys.Enter)
                            Assert.Empty(DataStoreAccess.DataStore.GetVinEntries())

                            Pages.Open(modApp.PAG.MENUSTOREDATA, modApp.PAG.DELETEDATA)
                            Station.Press(Keys.Enter)
                            Assert.Equal("", Pages.Message()) ' nothing to delete: no question
                        Finally
                            DataStoreAccess.DataStoreEnabled = False
                        End Try
                    End Sub)
    End Sub

    ''' <summary>A recovery's results as the results page stores them for the vehicle.</summary>
    Private Shared Sub Store(ByVal vin As String, ByVal make As String, ByVal model As String, ByVal kg As Single)
        modDb.gastrCliente(1) = make
        modDb.gastrCliente(2) = model
        modDb.gastrCliente(5) = vin
        wRecupero.gsngRefrigeranteRecuperato = kg
        Dim r As New ReportData
        wEsiti.StoreVehicleData(r)
        wEsiti.StoreProcedureData(modApp.PAG.RECUPERO, r)
    End Sub
End Class
