' N03: an Asanet service order, from the main menu's Asanetwork entry. The page asks the server program for
' the order list (ASANETLIST_REQUEST); the server writes the client's list to AsanetServices.txt and says so
' (MSG_AC_EU_LOGIC 93); the operator starts the new order (<order>/<pos>;START), the client takes it (92)
' and the recovery runs for its vehicle. Its end writes \NANDFlash\AC\<order>_<pos>_Y_AsanetResult.xml and
' removes the order's STOP mark.
Imports System.IO
Imports System.Windows.Forms
Imports R1234YFapp

Public Class AsanetTests

    ''' <summary>
    ''' The first row's fields 4711 and 2 give the order/position used in the START event and the
    ''' file names below, and its plate and VIN are looked for on the IUP page and in the result
    ''' XML.
    ''' </summary>
    Private Const ROWS As String =
        "AB123CD;Fiat;Panda;312;0000;000;12000;ZFA31200000123456;4711;2;New;Herr;Max;Muster;Hauptstr. 1;Berlin;10115;030123;01.02.2024" & vbCrLf &
        "XY987ZZ;VW;Golf;1K;0603;AAB;80000;WVWZZZ1KZAW000001;4712;1;Active;Frau;Eva;Schmidt;Ring 2;Koeln;50667;0221456;02.02.2024" & vbCrLf

    <Fact>
    Public Sub OrderListShownAndOrderRunToItsResult()
        Station.Run(Sub()
                        Station.Standby()
                        ServerSide.Start()
                        ' The answers are registered before the page is opened, since the page's
                        ' request can arrive as soon as ASANET shows.
                        ServerSide.Answer("ASANETLIST_REQUEST", Sub()
                                                                    File.WriteAllText(Station.Host("NANDFlash/ac/AsanetServices.txt"), ROWS)
                                                                    ServerSide.PostLogic(93)
                                                                End Sub)
                        ServerSide.Answer("4711/2;START", Sub()
                                                              ' The STOP mark exists while the order runs; the
                                                              ' check after the recovery's end expects it removed.
                                                              File.WriteAllText(Station.Host("NANDFlash/ac/4711_2.STOP"), "")
                                                              ServerSide.PostLogic(92)
                                                          End Sub)
                        Station.Sensor("vehicle_refrigerant", "0.45")
                        Station.Sensor("vehicle_oil", "15")
                        Station.Sensor("airpurge_seconds", "4")
                        gblnAsanetwork = True
                        Station.Press(Keys.F7)
                        Station.WaitPage(PAG.MENUMAIN)
                        Station.Press(Keys.D5)
                        Station.WaitPage(PAG.ASANET)
                        ' Control 2 becoming visible marks the list as filled from
                        ' AsanetServices.txt.
                        Assert.True(Station.Wait(Function() gCtl.Ctl(2).ctl.Visible), "order list")
                        Station.Press(Keys.Enter)
                        Assert.True(ServerSide.Received("4711/2;START"))
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENURRR)
                        Station.Press(Keys.D1)
                        Station.WaitPage(PAG.IUP)
                        Assert.Contains("AB123CD", Station.Shown())
                        ' A condition that is never true makes this a plain 3.5 s pause before
                        ' Enter.
                        Station.Wait(Function() False, 3.5)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.ESI, 30)
                        ' The result file name joins order 4711 and position 2 from the started
                        ' row.
                        Dim xml As String = File.ReadAllText(Station.Host("NANDFlash/ac/4711_2_Y_AsanetResult.xml"))
                        Assert.Contains("ZFA31200000123456", xml)
                        Assert.False(File.Exists(Station.Host("NANDFlash/ac/4711_2.STOP")))
                        Station.Press(Keys.Enter)
                        ' After the results the station returns to the order list, and Escape then
                        ' leads back to the main menu.
                        Station.WaitPage(PAG.ASANET, 20)
                        Station.Wait(Function() gCtl.Ctl(1).ctl.Visible)
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUMAIN)
                        ' The flag is reset so later tests start without it.
                        gblnAsanetwork = False
                    End Sub)
    End Sub

End Class
