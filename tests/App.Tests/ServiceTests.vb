Imports System.Windows.Forms
Imports R1234YFapp
Imports R1234YFapp.modApp

' Service pages (V01, V03-V12, V15, V17, V18), reached from the menus with the keypad.
<Collection("Station")>
Public Class ServiceTests
    Private ReadOnly S As Station

    Public Sub New(ByVal s As Station)
        Me.S = s
    End Sub

    ' V01: Settings › Service asks for the service password; a wrong one goes back to the menu, the right
    ' one opens the Service menu, and Service › Production asks for the production password.
    <Fact>
    Public Sub V01_ServiceAndProductionPasswords()
        S.Home()
        S.Menu(0, 0)
        S.Type("SRV_PASX")
        S.Key(Keys.Enter)
        Assert.Equal(PAG.MENUSETUP, gPag)
        S.Key(Keys.Enter)
        S.Type("SRV_PASS")
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUSERVICE)
        S.Key(Keys.Enter)
        S.Type("SRV_PASS")
        S.Key(Keys.Enter)
        Assert.Equal(PAG.MENUSERVICE, gPag)
        S.Key(Keys.Enter)
        S.Type("PRD_PASS")
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUPRODUCTION)
    End Sub
End Class
