Imports System.Windows.Forms
Imports R1234YFapp

' R05 Printer test: the test page of a language's code page. The unit's mPLUS2 printer is switched
' by the code page it is sent; the MiniPLUS printer is programmed with the language's PLUS_CP*.PSW
' file first and prints nothing when the file is missing.
Public Class PrinterTestTests
    <Fact>
    Public Sub R05_Test_pages_print_in_the_languages_code_page()
        Station.Run(Sub()
                        Dim board As String = Station.Host("board.txt")
                        Dim boardBefore As String = If(IO.File.Exists(board), IO.File.ReadAllText(board), "")
                        Dim psw As String = Station.Host("NANDFlash/ac/PLUS_CP1252.PSW")
                        Try
                            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
                            Dim mark As Integer = Station.Printed().Length
                            Station.Press(Keys.Enter) ' English, the unit's language
                            Assert.Contains("Code Page 1252", Pages.PrintedSince(mark))
                            Station.Press(Keys.Escape)

                            IO.File.AppendAllText(board, "printer_id=2" & vbLf) ' a MiniPLUS printer
                            modStampa.prn_Init()
                            IO.File.Copy(Station.Host("NANDFlash/ac/EN.dll"), Station.Host("NANDFlash/ac/DE.dll"), True) ' German installed
                            IO.File.Move(psw, psw & ".away")
                            mark = Station.Printed().Length
                            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
                            Pages.Tap("wPrinterTest", "lstM", 1)
                            Station.Press(Keys.Enter)
                            Station.WaitPage(modApp.PAG.MENUFUNCTIONS, 30) ' "printer file not found"
                            Assert.Equal("", Pages.PrintedSince(mark))

                            IO.File.Move(psw & ".away", psw)
                            Pages.Open(modApp.PAG.MENUFUNCTIONS, modApp.PAG.PRINTERTEST)
                            Pages.Tap("wPrinterTest", "lstM", 1)
                            Station.Press(Keys.Enter)
                            Assert.Contains("Code Page 1252", Pages.PrintedSince(mark))
                            Station.Press(Keys.Escape) ' the printer goes back to the unit's language
                            Station.WaitPage(modApp.PAG.MENUFUNCTIONS, 30)
                            Assert.Equal(modLingue.LNGG.EN, modLingue.gidLngg)
                        Finally
                            If IO.File.Exists(psw & ".away") Then IO.File.Move(psw & ".away", psw)
                            IO.File.Delete(Station.Host("NANDFlash/ac/DE.dll"))
                            IO.File.WriteAllText(board, boardBefore)
                            modStampa.prn_Init()
                        End Try
                    End Sub)
    End Sub
End Class
