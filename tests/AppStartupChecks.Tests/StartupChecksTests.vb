Imports System.IO
Imports R1234YFapp

''' <summary>S05, the start-up checks (JOBS.md section 1), on a unit at the factory whose production test is done.</summary>
Public Class StartupChecksTests

    <Fact>
    Public Sub S05_FullCylinderAtStartupTestLeadsToHoseClearing()
        Using b As New BootUnit(Sub(u)
                                    u.SetKey("NANDFlash/ac/R1234YFapp.ini", "Unitstatus", "1")
                                    File.WriteAllText(u.Host("NANDFlash/ac/R1234YF_prod.ini"), "")
                                    ' 7: wMain's Errori.err_startup_cylinderfull
                                    File.AppendAllText(u.Host("sensors.txt"), "startup_warnings=7" & vbLf)
                                End Sub)
            ' The full cylinder reported: the hose clearing page or, once it is done, the page it came from.
            Assert.True(b.WaitFor(Function() gPag = PAG.STARTUPHOSECLEARING OrElse gPagp = PAG.STARTUPHOSECLEARING), gPag.ToString & " " & gPagp.ToString & " " & wMain.intStsMain.ToString & " " & gblnStartupHoseClearing)
            ' The page settled (its procedure started) before the debug exit ends the program.
            Threading.Thread.Sleep(2000)
        End Using
    End Sub

End Class
