Imports System.IO
Imports System.Windows.Forms
Imports R1234YFapp

' The Update menu (Main menu > Update), from the standby keys, with the card in the unit (\SDMemory\u\).
Public Class UpdateMenuTests

    ' Main menu, then its Update entry (six entries a page: Right pages on, the digit picks).
    Private Shared Sub UpdateMenu()
        Station.Press(Keys.F7)
        Station.WaitPage(PAG.MENUMAIN)
        Dim n As Integer = 3 + If(gblnSAE, 0, 1) + If(gblnAsanetwork, 1, 0) + If(gblnCOREMenu, 1, 0) +
                           If(Not gblnSAE And gblnTUVmode, 1, 0) + 2
        For i = 1 To (n - 1) \ 6
            Station.Press(Keys.Right)
        Next
        Station.Press(Keys.D1 + (n - 1) Mod 6)
        Station.WaitPage(PAG.MENUUPDATE)
    End Sub

    Private Shared Function Msg() As String
        Return If(gblnMsgBoxView, fMain.lblMsgBox.Text & vbLf & fMain.lblMsgBox0.Text, "")
    End Function

    ''' <summary>
    ''' U02: Update DB copies the card's \u\*.db into the application folder and lists the database again.
    ''' </summary>
    <Fact>
    Public Sub U02_UpdateDatabase_copies_the_cards_database_and_lists_it()
        Station.Run(Sub()
                        Dim db As String = If(gblnRefrigerantType, NF_DBEU_1234YF, NF_DBEU)
                        Dim listed = gauDbIds
                        Directory.CreateDirectory(Station.Host("SDMemory/u"))
                        File.WriteAllText(Station.Host("SDMemory/u/" & db), "database of the card")
                        Try
                            Station.Standby()
                            UpdateMenu()
                            Station.Press(Keys.D2)
                            Assert.True(Station.Wait(Function() Msg().Contains(lng_Gets(IDS.Aggiornare_Db_QUESTION))), Msg())
                            Station.Press(Keys.Enter)
                            Assert.True(Station.Wait(Function() File.Exists(Station.Host("NANDFlash/ac/" & db)) AndAlso gauDbIds IsNot Nothing AndAlso gauDbIds(0).strNf = db))
                            Assert.Equal("database of the card", File.ReadAllText(Station.Host("NANDFlash/ac/" & db)))
                            Assert.False(Directory.Exists(Station.Host("SDMemory/u/tmp0")))
                        Finally
                            Station.Wait(Function() False, 2)
                            File.Delete(Station.Host("NANDFlash/ac/" & db))
                            Directory.Delete(Station.Host("SDMemory/u"), True)
                            gauDbIds = listed
                            gblnDbOnLine = listed IsNot Nothing
                            Station.Standby()
                        End Try
                    End Sub)
    End Sub

    ''' <summary>
    ''' U01: Update application asks, and OK ends the application for the update (SHUTDOWN.UPDATE, after which
    ''' main starts \Windows\launch.exe); the request is taken back here so the station stays up.
    ''' </summary>
    <Fact>
    Public Sub U01_UpdateApplication_ends_the_application_for_the_updater()
        Station.Run(Sub()
                        Directory.CreateDirectory(Station.Host("SDMemory/u"))
                        Try
                            Station.Standby()
                            UpdateMenu()
                            Station.Press(Keys.D1)
                            Assert.True(Station.Wait(Function() Msg().Contains(lng_Gets(IDS.Aggiornare_l_applicazione_QUESTION))), Msg())
                            Dim a As New KeyEventArgs(Keys.Enter)
                            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fMain, {a})
                            GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fMain, {a})
                            Assert.True(Station.Wait(Function() gShutDown = SHUTDOWN.UPDATE, 5))
                        Finally
                            gShutDown = SHUTDOWN.NORMAL
                            Directory.Delete(Station.Host("SDMemory/u"), True)
                            Station.Standby()
                        End Try
                    End Sub)
    End Sub
End Class
