' N01, N02: the workshop (CoWo) server from the station's CoRe pages, against the workshop server stand-in
' (stubs/CoWoServer) on 127.0.0.1 over HTTPS, its certificate among the station's trusted roots.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports R1234YFapp

Public Class CoWoTests

    Private Shared Function StartServer(ByRef port As Integer) As CoWoWorkshopServer.WorkshopServer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' workshop.json in the test output folder is the server's data. Its storage folder is
        ' under the station's host tree, which is where N01 later reads reports and workshop.json.
        Dim s As New CoWoWorkshopServer.WorkshopServer(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "workshop.json"), Station.Host("cowo"))
        s.Start()
        s.TrustIn(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return s
    End Function

    ' The station's settings page, as the operator fills it in and confirms it.
    Private Shared Sub Settings(ByVal port As Integer, ByVal password As String)
        ' Host, port, user and password go into controls 1, 3, 5 and 7, the same order as the
        ' array N01 passes to app_SaveCoWoSettings.
        Station.WaitPage(PAG.COWO_CFG)
        gCtl.Ctl(1).ctl.Text = "127.0.0.1"
        gCtl.Ctl(3).ctl.Text = port.ToString()
        gCtl.Ctl(5).ctl.Text = "cowo"
        gCtl.Ctl(7).ctl.Text = password
        Station.Press(Keys.Enter)
    End Sub

    ' N02: the settings page keeps a wrong password out of COWO.cfg and shows the failure as coded; the
    ' right one registers the station and is saved.
    <Fact>
    Public Sub SettingsPageSavesWhatConnects()
        Station.Run(Sub()
                        Station.Standby()
                        Dim port As Integer
                        Dim server = StartServer(port)
                        ' Finally stops the server and clears the CoRe globals even when an assert
                        ' fails, so the next test starts without a connection.
                        Try
                            gblnCOREMenu = True
                            Station.Press(Keys.F7)
                            Station.WaitPage(PAG.MENUMAIN)
                            Station.Press(Keys.D5)
                            Station.WaitPage(PAG.COWO)
                            Station.Wait(Function() gCtl.Ctl(2).ctl.Visible)
                            Station.Press(Keys.D3)
                            Settings(port, "wrong")
                            ' The message may be split over two labels, so both texts are joined
                            ' before searching.
                            Assert.True(Station.Wait(Function() (fMain.lblMsgBox.Text & fMain.lblMsgBox0.Text).Contains(lng_Gets(IDS.CoRe_server_not_found))), fMain.lblMsgBox.Text & fMain.lblMsgBox0.Text)
                            Dim cfg As String = File.ReadAllText(Station.Host("NANDFlash/ac/COWO.cfg"))
                            ' A failed attempt still writes COWO.cfg with a FALSE status, but
                            ' without the password typed.
                            Assert.Contains("LAST_CONNECTION_STATUS = FALSE", cfg)
                            Assert.DoesNotContain("wrong", cfg)
                            ' Enter dismisses the message and returns to the settings page that
                            ' Settings waits for.
                            Station.Press(Keys.Enter)
                            Settings(port, "password")
                            Station.WaitPage(PAG.COWO)
                            cfg = File.ReadAllText(Station.Host("NANDFlash/ac/COWO.cfg"))
                            Assert.Contains("LAST_CONNECTION_STATUS = TRUE", cfg)
                            ' The port is picked per run, so finding it proves this save rather
                            ' than a leftover file.
                            Assert.Contains("TCPPort = " & port, cfg)
                            Assert.Contains("Password = password", cfg)
                            Assert.True(gCowo.IsRegistered)
                            Station.Wait(Function() gCtl.Ctl(6).ctl.Visible)
                            Station.Press(Keys.Escape)
                            Station.WaitPage(PAG.STBY)
                        Finally
                            server.Stop()
                            gblnCOREMenu = False
                            gCowo = Nothing
                            gCowoConnected = False
                        End Try
                    End Sub)
    End Sub

    ' N01: the open AC task of a job card is fetched from the server and started, a recovery runs for its
    ' vehicle, and at its end the result XML and the PDF report (CoWoReport, PDFsharp) are posted and the
    ' task finished.
    <Fact>
    Public Sub JobCardTaskRunReportedAndFinished()
        Station.Run(Sub()
                        Station.Standby()
                        Dim port As Integer
                        Dim server = StartServer(port)
                        Try
                            ' Settings are saved directly, skipping the settings page; the fifth
                            ' field is left empty.
                            app_SaveCoWoSettings(New String() {"127.0.0.1", port.ToString(), "cowo", "password", ""})
                            ' The 0.45 refrigerant reading reappears as "0.450" in the result XML
                            ' and in the measures list.
                            Station.Sensor("vehicle_refrigerant", "0.45")
                            Station.Sensor("vehicle_oil", "15")
                            Station.Sensor("airpurge_seconds", "4")
                            gblnCOREMenu = True
                            Station.Press(Keys.F7)
                            Station.WaitPage(PAG.MENUMAIN)
                            Station.Press(Keys.D5)
                            Station.WaitPage(PAG.COWO)
                            ' Shown() as the message records the screen if the connection or the
                            ' first entry never comes.
                            Assert.True(Station.Wait(Function() gCowoConnected AndAlso gCtl.Ctl(0).ctl.Enabled), Station.Shown())
                            Station.Press(Keys.D1)
                            Assert.True(Station.Wait(Function() gCtl.Ctl(7).ctl.Enabled), Station.Shown())
                            Assert.Contains("AB123CD", Station.Shown() & gvehicleData.plate)
                            Station.Press(Keys.Enter)
                            Assert.True(Station.Wait(Function() Station.Shown().Contains(lng_Gets(IDS.Recupero))), Station.Shown())
                            Station.Press(Keys.D3)
                            Station.WaitPage(PAG.IUP)
                            Station.Wait(Function() False, 3.5)
                            Station.Press(Keys.Enter)
                            Station.WaitPage(PAG.ESI, 30)
                            Station.WaitPage(PAG.STBY, 40) ' the results page closes by itself at the air purge's end

                            ' The server stores what is posted for task t1 under this folder.
                            Dim stored As String = Station.Host("cowo/reports/t1/")
                            Dim xml As String = File.ReadAllText(stored & "result.xml")
                            Assert.Contains("<REGISTRATION>AB123CD</REGISTRATION>", xml)
                            Assert.Contains("0.450", xml)
                            ' A PDF starts with the four ASCII bytes "%PDF".
                            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(stored & "result.pdf"), 0, 4))
                            ' The predicate overload checks that some measure of the procedure
                            ' equals "0.450".
                            Assert.Contains(gmeasuresProcedure, Function(m) m.measure = "0.450") ' what the report lists
                            Dim data As String = File.ReadAllText(Station.Host("cowo/workshop.json"))
                            ' The server's own data must show the task finished after the posts.
                            Assert.Contains("""state"": ""FINISHED""", data)
                            Assert.Contains("AWNTXAC030", data)
                        Finally
                            server.Stop()
                            gblnCOREMenu = False
                            gCowo = Nothing
                            gCowoConnected = False
                        End Try
                    End Sub)
    End Sub

End Class
