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

    ''' <summary>A tap on a row of the page's list (the unit's touch screen).</summary>
    Public Sub TapRow(ByVal row As Integer)
        For Each c As Control In fMain.Controls
            If TypeOf c Is clsLstMobile AndAlso c.Visible Then
                Dim l As clsLstMobile = CType(c, clsLstMobile)
                Dim y As Integer = row * l.HeightItem + l.HeightItem \ 2
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, 10, y, 0)})
                Exit For
            End If
        Next
        Station.Wait(Function() False, 0.3)
    End Sub

    ''' <summary>A row of a page's list as the page holds it (its aulstMdata).</summary>
    Public Function Row(ByVal page As Type, ByVal i As Integer) As UDT_LSTCOLITEM
        Dim rows As Array = CType(page.GetField("aulstMdata", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Array)
        Return CType(rows.GetValue(i), UDT_LSTCOLITEM)
    End Function

    ''' <summary>The texts of every visible control on the form (pages with controls of their own).</summary>
    Public Function ControlTexts() As String
        Dim sb As New Text.StringBuilder
        For Each c As Control In fMain.Controls
            If c.Visible AndAlso c.Text <> "" Then sb.Append(c.Text).Append("|")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>What a page's list shows for an ADC channel (the row whose intdat is the channel).</summary>
    Public Function Shows(ByVal page As Type, ByVal channel As Integer) As String
        Dim rows As Array = CType(page.GetField("aulstMdata", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Array)
        If rows Is Nothing Then Return ""
        For Each r As UDT_LSTCOLITEM In rows
            If r.intdat = channel Then Return CStr(r.dat)
        Next
        Return ""
    End Function

    Public Function Values() As String
        Return IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YF_values.ini"))
    End Function

    ''' <summary>What the page shows, with its message box when one is up.</summary>
    Public Function Screen() As String
        Dim s As String = Station.Shown()
        If gblnMsgBoxView Then s &= "|" & fMain.lblMsgBox.Text & "|" & fMain.lblMsgBox0.Text
        ' The message box wraps its lines to the screen's width.
        Return s.Replace(vbCr, "").Replace(vbLf, " ")
    End Function

    Public Sub WaitText(ByVal text As String, Optional ByVal seconds As Double = 20)
        If Not Station.Wait(Function() Screen().Contains(text), seconds) Then
            Throw New Exception("""" & text & """ not shown on " & gPag.ToString() & ": " & Screen())
        End If
    End Sub
End Module
