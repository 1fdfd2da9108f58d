Imports System.Windows.Forms
Imports R1234YFapp

' D01 Vehicle A/C database: the database the build ships (DbGen from 001_R1234YFapp/dbgen/dbecold.txt)
' browsed on the database page as a user does: make, model (the type level "-" is passed), year, then
' the vehicle's data, its printed sheet, and OK passes the charge to the procedure.
Public Class DbTests
    <Fact>
    Public Sub BrowsingByMakeModelAndYearGivesTheAmountsAndTheSheet()
        Using u As New Unit()
            Pages.Boot(u)
            modDb.gidDbSel = 0
            Pages.Open(modApp.PAG.MENUDBASE, modApp.PAG.D11)
            Pages.Key(Keys.Enter) ' Alfa Romeo
            Pages.Key(Keys.Enter) ' Giulia
            Pages.Key(Keys.Enter) ' 2016-2023
            Assert.Equal(520, modDb.uDati.intCarica)
            Assert.Equal({"Refrigerant (g)", "Compressor oil (ml)", "Oil type"}, modDb.uDati.astrDes)
            Assert.Equal({"520", "110", "PAG 46 YF"}, modDb.uDati.astrDat)

            Pages.Key(Keys.F1)
            Dim sheet As String = Pages.Printed(u)
            Assert.Contains("Alfa Romeo", sheet)
            Assert.Contains("Giulia", sheet)
            Assert.Contains("Compressor oil (ml)" & vbLf & "110", sheet)

            Pages.Pump(2200) ' the page takes keys again two seconds after printing
            Pages.Key(Keys.Enter)
            Assert.Equal("520", modDb.gastrCliente(modDb.IDCLI.CARICA))
            Assert.Equal("Alfa Romeo", modDb.gastrCliente(modDb.IDCLI.MARCA))
            Assert.Equal("Giulia", modDb.gastrCliente(modDb.IDCLI.MODELLO))
        End Using
    End Sub

    ''' <summary>
    ''' A database of type 10 or more needs the licence code: the page shows the unit's personal code
    ''' and asks for the code before it reads any vehicle (the I/O board accepts none).
    ''' </summary>
    <Fact>
    Public Sub ADatabaseThatNeedsACodeAsksForItFirst()
        Using u As New Unit()
            Pages.Boot(u)
            Dim nf As String = u.Host("NANDFlash/ac/" & modDb.gauDbIds(0).strNf)
            Dim db = IO.File.ReadAllBytes(nf)
            db(1) = 12 ' TypeDB
            IO.File.WriteAllBytes(nf, db)
            modDb.gidDbSel = 0
            Pages.Open(modApp.PAG.MENUDBASE, modApp.PAG.D11)
            Assert.Contains(lng_Gets(modLingue.IDS.digitare_codice) & vbLf & lng_Gets(modLingue.IDS.Personal_Code), Pages.Message())
            Assert.Null(modDb.uList(0).str) ' no make read
        End Using
    End Sub
End Class
