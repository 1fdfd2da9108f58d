Imports System.Windows.Forms
Imports R1234YFapp

' The service and production pages as a person reaches them: from standby the Menu key, the menu entries
' by their place (Down, Right for the next screen of a menu), OK; text typed into the page's field; what the
' page and its message box show.
Friend Module ServiceMenus

    ''' <summary>From standby: Menu, then at each menu the entry at that place (Down presses) and OK.</summary>
    Public Sub Menu(ByVal ParamArray places() As Integer)
        Station.Standby()
        Station.Press(Keys.F7)
        Station.WaitPage(PAG.MENUMAIN)
        Pick(places)
    End Sub

    ''' <summary>In a menu: the entry at each place in turn (6 a screen: Right for the next screens).</summary>
    Public Sub Pick(ByVal ParamArray places() As Integer)
        For Each n In places
            Station.Wait(Function() False, 0.5)
            ' A menu may open on the screen and entry it showed last: first screen, first entry.
            For i As Integer = 1 To 4
                Station.Press(Keys.Left)
            Next
            For i As Integer = 1 To 5
                Station.Press(Keys.Up)
            Next
            For i As Integer = 1 To n \ 6
                Station.Press(Keys.Right)
            Next
            For i As Integer = 1 To n Mod 6
                Station.Press(Keys.Down)
            Next
            Station.Press(Keys.Enter)
        Next
    End Sub

    ''' <summary>Settings › Service with the service password.</summary>
    Public Sub ServiceMenu()
        Menu(0, 0)
        Typed("SRV_PASS")
        Station.WaitPage(PAG.MENUSERVICE)
    End Sub

    ''' <summary>Service › Production with the production password.</summary>
    Public Sub ProductionMenu()
        ServiceMenu()
        Pick(0)
        Typed("PRD_PASS")
        Station.WaitPage(PAG.MENUPRODUCTION)
    End Sub

    ''' <summary>Text typed into the input box (password) and OK.</summary>
    Public Sub Typed(ByVal text As String)
        Station.Wait(Function() txtMobInput IsNot Nothing)
        txtMobInput.Text = text
        Station.Press(Keys.Enter)
    End Sub

    ''' <summary>Text typed into a page's field (its gCtl index) and OK.</summary>
    Public Sub Entered(ByVal box As Integer, ByVal text As String)
        gCtl.Ctl(box).ctl.Text = text
        Station.Press(Keys.Enter)
    End Sub

    ''' <summary>What the page shows, with its message box when one is up.</summary>
    Public Function Screen() As String
        Dim s As String = Station.Shown()
        If gblnMsgBoxView Then s &= "|" & fMain.lblMsgBox.Text & "|" & fMain.lblMsgBox0.Text
        Return s
    End Function

    Public Sub WaitText(ByVal text As String, Optional ByVal seconds As Double = 20)
        If Not Station.Wait(Function() Screen().Contains(text), seconds) Then
            Throw New Exception("""" & text & """ not shown on " & gPag.ToString() & ": " & Screen())
        End If
    End Sub
End Module
