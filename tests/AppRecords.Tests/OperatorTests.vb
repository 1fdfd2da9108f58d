Imports System.Windows.Forms
Imports R1234YFapp

' D03 Operators (Operator.csv): the operator step's list starts with "new operator"; the new operator
' page refuses an empty name and appends the operator; the one chosen goes on the procedure's ticket.
Public Class OperatorTests
    <Fact>
    Public Sub D03_Operators_are_added_and_one_is_chosen()
        Station.Run(Sub()
                        Dim csv As String = Station.Host("NANDFlash/ac/Operator.csv")
                        IO.File.Delete(csv)
                        modApp.gPagReturn = modApp.PAG.MENUMAIN ' the procedure that asked
                        Pages.Open(modApp.PAG.IUP, modApp.PAG.SELOPERATOR)
                        Station.Press(Keys.Enter) ' "+ new operator"
                        Station.WaitPage(modApp.PAG.NEWOPERATOR)
                        Station.Press(Keys.Enter)
                        Assert.False(IO.File.Exists(csv)) ' no name: "value not valid"
                        Add("Mario", "Rossi", "M7")
                        Station.WaitPage(modApp.PAG.SELOPERATOR)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(modApp.PAG.NEWOPERATOR)
                        Add("Anna", "Verdi", "A9")
                        Assert.Equal({"Mario;Rossi;M7;", "Anna;Verdi;A9;"}, IO.File.ReadAllLines(csv))

                        Station.WaitPage(modApp.PAG.SELOPERATOR)
                        Station.Wait(Function() False, 0.5)
                        Pages.Tap("uSelOperator", "lstM", 1) ' the newest is listed first
                        Station.Press(Keys.Enter)
                        Assert.Equal("Anna Verdi (A9)", modApp.gstrOperatore)
                        Station.WaitPage(modApp.PAG.MENUMAIN)
                        modApp.gstrOperatore = ""
                    End Sub)
    End Sub

    ' F7 then OK deletes the chosen operator only, not one whose id starts the same.
    <Fact>
    Public Sub D03_Deleting_an_operator_keeps_the_others()
        Station.Run(Sub()
                        Dim csv As String = Station.Host("NANDFlash/ac/Operator.csv")
                        IO.File.WriteAllLines(csv, {"Mario;Rossi;M7;", "Mario;Rossi;M77;"})
                        Pages.Open(modApp.PAG.IUP, modApp.PAG.SELOPERATOR)
                        Pages.Tap("uSelOperator", "lstM", 2) ' M7, listed after the newer M77
                        Station.Press(Keys.F7)
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() False, 0.5)
                        Assert.Equal({"Mario;Rossi;M77;"}, IO.File.ReadAllLines(csv))
                        Station.Press(Keys.Escape)
                        Station.WaitPage(modApp.PAG.STBY)
                    End Sub)
    End Sub

    ' F7 on a field of the new operator page brings up the on-screen keyboard, which draws all its rows.
    <Fact>
    Public Sub D03_The_keyboard_comes_up_on_the_new_operator_page()
        Station.Run(Sub()
                        modApp.gPagReturn = modApp.PAG.MENUMAIN
                        Pages.Open(modApp.PAG.IUP, modApp.PAG.SELOPERATOR)
                        Station.Press(Keys.Enter) ' "+ new operator"
                        Station.WaitPage(modApp.PAG.NEWOPERATOR)
                        Station.Press(Keys.F7)
                        Assert.True(modAppLayout.sipMobile IsNot Nothing AndAlso modAppLayout.sipMobile.Visible)
                        Using bmp As New Drawing.Bitmap(240, 80)
                            modAppLayout.sipMobile.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, 240, 80))
                        End Using
                        Assert.Empty(Station.Thrown)
                        Station.Press(Keys.F7)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(modApp.PAG.SELOPERATOR)
                        Station.Press(Keys.Escape)
                    End Sub)
    End Sub

    Private Shared Sub Add(ByVal name As String, ByVal surname As String, ByVal id As String)
        modAppLayout.gCtl.Ctl(1).ctl.Text = name
        modAppLayout.gCtl.Ctl(3).ctl.Text = surname
        modAppLayout.gCtl.Ctl(5).ctl.Text = id
        Station.Press(Keys.Enter)
    End Sub
End Class
