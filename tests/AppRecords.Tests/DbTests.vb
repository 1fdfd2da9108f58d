Imports System.Windows.Forms
Imports R1234YFapp

' D01 Vehicle A/C database: the database the build ships (DbGen from 001_R1234YFapp/dbgen/dbecold.txt)
' browsed on the database page with the keypad: make, model (the type level "-" is passed), year, then
' the vehicle's data, its printed sheet, and OK passes the charge to the procedure.
Public Class DbTests
    ''' <summary>The databases of the build in the app folder, listed as at start-up.</summary>
    Private Shared Sub Install()
        For Each db In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.db")
            IO.File.Copy(db, Station.Host("NANDFlash/ac/" & IO.Path.GetFileName(db)), True)
        Next
        modDb.gblnDbOnLine = modDb.db_GetDBList()
        modDb.gidDbSel = 0
    End Sub

    <Fact>
    Public Sub D01_Browsing_by_make_model_and_year_gives_the_amounts_and_the_sheet()
        Station.Run(Sub()
                        Install()
                        Pages.Open(modApp.PAG.MENUDBASE, modApp.PAG.D11)
                        Station.Press(Keys.Enter) ' Alfa Romeo
                        Station.Press(Keys.Enter) ' Giulia
                        Station.Press(Keys.Enter) ' 2016-2023
                        Assert.Equal(520, modDb.uDati.intCarica)
                        Assert.Equal({"Refrigerant (g)", "Compressor oil (ml)", "Oil type"}, modDb.uDati.astrDes)
                        Assert.Equal({"520", "110", "PAG 46 YF"}, modDb.uDati.astrDat)

                        Dim mark As Integer = Station.Printed().Length
                        Station.Press(Keys.F1)
                        Dim sheet As String = Pages.PrintedSince(mark)
                        Assert.Contains("Alfa Romeo", sheet)
                        Assert.Contains("Giulia", sheet)
                        Assert.Contains("Compressor oil (ml)" & vbLf & "110", sheet)

                        Station.Wait(Function() False, 2.2) ' the page takes keys again two seconds after printing
                        Station.Press(Keys.Enter)
                        Assert.Equal("520", modDb.gastrCliente(modDb.IDCLI.CARICA))
                        Assert.Equal("Alfa Romeo", modDb.gastrCliente(modDb.IDCLI.MARCA))
                        Assert.Equal("Giulia", modDb.gastrCliente(modDb.IDCLI.MODELLO))
                        modDb.gblnDbAutoSelected = False ' vehicle data cleared, as after the service
                        modDb.app_InitCliente()
                    End Sub)
    End Sub

    ''' <summary>
    ''' A database of type 10 or more needs the licence code: the page shows the unit's personal code
    ''' and asks for the code before it reads any vehicle (the I/O board accepts none).
    ''' </summary>
    <Fact>
    Public Sub D01_A_database_that_needs_a_code_asks_for_it_first()
        Station.Run(Sub()
                        Install()
                        Dim nf As String = Station.Host("NANDFlash/ac/" & modDb.gauDbIds(0).strNf)
                        Dim db = IO.File.ReadAllBytes(nf)
                        db(1) = 12 ' TypeDB
                        IO.File.WriteAllBytes(nf, db)
                        Try
                            Pages.Open(modApp.PAG.MENUDBASE, modApp.PAG.D11)
                            Assert.Contains(lng_Gets(modLingue.IDS.digitare_codice) & vbLf & lng_Gets(modLingue.IDS.Personal_Code), Pages.Message())
                            Assert.Null(modDb.uList(0).str) ' no make read
                            Station.Press(Keys.Escape) ' leaves: "operation failed"
                            If modApp.gPag = modApp.PAG.D11 Then Station.Press(Keys.Escape)
                            Station.WaitPage(modApp.PAG.MENUDBASE)
                        Finally
                            Install()
                        End Try
                    End Sub)
    End Sub
End Class
