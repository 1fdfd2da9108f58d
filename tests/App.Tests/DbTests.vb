Imports R1234YFapp

' D01 Vehicle A/C database: the dbecold.db the build ships (DbGen from 001_R1234YFapp/dbgen/dbecold.txt)
' read through modDb as the database page walks it: make, model, type, year, then the vehicle's data.
Public Class DbTests
    <Fact>
    Public Sub ShippedDatabaseLeadsByMakeModelAndYearToTheAmounts()
        Using u As New Unit()
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbecold.db"), u.Host("NANDFlash/ac/dbecold.db"))
            modLingue.gidLngg = modLingue.LNGG.EN
            modDb.gstrNfDb = "\NANDFlash\ac\dbecold.db"
            Dim d() As String = Nothing, v() As String = Nothing

            Assert.Equal(0, modDb.db_ReadHeader(modDb.gstrNfDb, modLingue.LNGG.EN))
            Assert.True((modDb.uHead.TypeDB And &HFF) < 10) ' opens without a licence code
            Assert.Equal(4, CInt(modDb.uHead.numLivelliSelAuto))

            Assert.Equal(5, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.FORWARD, 0, 0, d, v))
            Assert.Equal(1, Array.IndexOf(d, "Fiat"))
            Assert.Equal(3, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.FORWARD, 1, 1, d, v))
            Assert.Equal("500", d(0))
            Assert.Equal(1, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.FORWARD, 0, 2, d, v))
            Assert.Equal("-", d(0)) ' a type level the page passes through
            Assert.Equal(2, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.FORWARD, 0, 3, d, v))
            Assert.Equal({"2013-2015", "2016-2023"}, d)

            Assert.Equal(3, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.DATA, 1, 4, d, v))
            Assert.Equal({"Refrigerant (g)", "Compressor oil (ml)", "Oil type"}, d)
            Assert.Equal({"400", "80", "PAG 46 YF"}, v)
            Assert.Equal(400, modDb.uDati.intCarica) ' the charge the page passes to the procedure

            ' Back from the years to the models of the make chosen (as Esc does).
            Assert.Equal(3, modDb.db_DbScroll(modDb.DBAUTO_NEXTLVL.BACKWARD, 1, 1, d, v))
            Assert.Equal({"500", "Panda", "Tipo"}, d)
        End Using
    End Sub
End Class
