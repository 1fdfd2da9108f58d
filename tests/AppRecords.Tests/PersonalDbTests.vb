Imports System.Windows.Forms
Imports R1234YFapp

' D02 Personal model database (R1234YFdbp.csv): models inserted on the insert page (an empty make is
' refused), one selected for the procedure, one deleted.
Public Class PersonalDbTests
    <Fact>
    Public Sub D02_Models_are_inserted_selected_and_deleted()
        Station.Run(Sub()
                        Dim csv As String = Station.Host("NANDFlash/ac/R1234YFdbp.csv")
                        IO.File.Delete(csv)
                        Pages.Open(modApp.PAG.MENUDBPERSONALE, modApp.PAG.D22)
                        Station.Press(Keys.Enter)
                        Assert.False(IO.File.Exists(csv)) ' no make: "data not valid"
                        Insert({"Tesla", "Model 3", "120", "750", "heat pump"})
                        Pages.Open(modApp.PAG.MENUDBPERSONALE, modApp.PAG.D22)
                        Insert({"Renault", "Zoe", "90", "600", "EV"})
                        Assert.Equal({"0;Tesla;Model 3;750;120;heat pump", "1;Renault;Zoe;600;90;EV"}, IO.File.ReadAllLines(csv).Skip(1))

                        Pages.Open(modApp.PAG.MENUDBPERSONALE, modApp.PAG.D21)
                        uDbaseP.lstLoghi.SelectedIndex = 1 ' arrow down
                        Station.Press(Keys.Enter)
                        Assert.True(modDb.gblnDbPersonalSelected)
                        Assert.Equal({"Renault", "Zoe", "600"}, {modDb.gastrCliente(1), modDb.gastrCliente(2), modDb.gastrCliente(6)})
                        modDb.gblnDbPersonalSelected = False ' vehicle data cleared, as after the service
                        modDb.app_InitCliente()

                        Pages.Open(modApp.PAG.MENUDBPERSONALE, modApp.PAG.D23)
                        Station.Press(Keys.Enter) ' the first one
                        Assert.Equal({"1;Renault;Zoe;600;90;EV"}, IO.File.ReadAllLines(csv).Skip(1))
                    End Sub)
    End Sub

    ''' <summary>Make, model, oil, charge and note typed into the page's fields, then OK.</summary>
    Private Shared Sub Insert(ByVal fields() As String)
        For i As Integer = 0 To 4
            modAppLayout.gCtl.Ctl(2 * i + 1).ctl.Text = fields(i)
        Next
        Station.Press(Keys.Enter)
    End Sub
End Class
