Imports System.Windows.Forms
Imports R1234YFapp

' Service pages (V01, V03-V12, V15, V17, V18), reached from the menus with the keypad.
Public Class ServiceTests

    ' V01: Settings › Service asks for the service password; a wrong one goes back to the menu, the right
    ' one opens the Service menu, and Service › Production asks for the production password.
    <Fact>
    Public Sub V01_ServiceAndProductionPasswords()
        Station.Run(Sub()
                        Menu(0, 0)
                        Typed("SRV_PASX")
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSETUP, gPag)
                        Pick(0)
                        Typed("SRV_PASS")
                        Station.WaitPage(PAG.MENUSERVICE)
                        Pick(0)
                        Typed("SRV_PASS")
                        Station.Wait(Function() False, 1)
                        Assert.Equal(PAG.MENUSERVICE, gPag)
                        Pick(0)
                        Typed("PRD_PASS")
                        Station.WaitPage(PAG.MENUPRODUCTION)
                    End Sub)
    End Sub
End Class
