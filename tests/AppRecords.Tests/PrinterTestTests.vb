Imports System.Windows.Forms
Imports R1234YFapp

' R05 Printer test: the test page of a language's code page. The unit's mPLUS2 printer is switched
' by the code page it is sent; the MiniPLUS printer is programmed with the language's PLUS_CP*.PSW
' file first and prints nothing when the file is missing.
Public Class PrinterTestTests
    <Fact>
    Public Sub TestPagesPrintInTheLanguagesCodePage()
        Using u As New Unit()
            Pages.Boot(u)
            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
            Pages.Key(Keys.Enter) ' English, the unit's language
            Assert.Contains("Code Page 1252", Pages.Printed(u))
            Pages.Key(Keys.Escape)

            IO.File.AppendAllText(u.Host("board.txt"), "printer_id=2" & vbLf) ' a MiniPLUS printer
            modStampa.prn_Init()
            IO.File.Copy(u.Host("NANDFlash/ac/EN.dll"), u.Host("NANDFlash/ac/DE.dll")) ' German installed
            IO.File.Move(u.Host("NANDFlash/ac/PLUS_CP1252.PSW"), u.Host("PLUS_CP1252.PSW"))
            IO.File.Delete(u.Host("printer.txt"))
            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
            Pages.Tap("wPrinterTest", "lstM", 1)
            Pages.Key(Keys.Enter)
            Assert.Equal("", Pages.Printed(u)) ' "printer file not found"
            Assert.Equal(modApp.PAG.MENUFUNCTIONS, modApp.gPag)

            IO.File.Move(u.Host("PLUS_CP1252.PSW"), u.Host("NANDFlash/ac/PLUS_CP1252.PSW"))
            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
            Pages.Tap("wPrinterTest", "lstM", 1)
            Pages.Key(Keys.Enter)
            Assert.Contains("Code Page 1252", Pages.Printed(u))
            Pages.Key(Keys.Escape) ' the printer goes back to the unit's language
            Assert.Equal(modLingue.LNGG.EN, modLingue.gidLngg)
            Assert.Equal(modApp.PAG.MENUFUNCTIONS, modApp.gPag)
        End Using
    End Sub
End Class
