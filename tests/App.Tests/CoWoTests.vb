' N01, N02: the workshop (CoWo) server through CoWoServer's own calls, against the workshop server
' stand-in (stubs/CoWoServer) on 127.0.0.1 over HTTPS, with its certificate among the trusted roots.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports R1234YFapp

Public Class CoWoTests

    Private Shared Function StartServer(ByVal u As Unit, ByRef port As Integer) As CoWoWorkshopServer.WorkshopServer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim s As New CoWoWorkshopServer.WorkshopServer(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "workshop.json"), u.Host("cowo"))
        s.Start()
        s.TrustIn(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return s
    End Function

    ' N01: the open AC task of a job card is fetched and started, its result XML and PDF report are
    ' posted and the task is finished.
    <Fact>
    Public Sub JobCardTaskRunReportedAndFinished()
        Using u As New Unit()
            Dim port As Integer
            Dim server = StartServer(u, port)
            Try
                Dim cowo As New CoWoServer("https", "127.0.0.1", port, "cowo", "password")
                Assert.True(cowo.RegisterTaskTypes(), cowo.GetErrorMessage())
                ggarageData = cowo.GetWorkshopData()
                Assert.Equal("Officina Rossi S.r.l.", ggarageData.company)
                Dim tasks As List(Of CoWoTask) = cowo.GetAvailableAcTask()
                Assert.Equal(1, tasks.Count)
                Dim task As CoWoTask = tasks(0)
                Assert.Equal("AB123CD", task.vehicle.licensePlate)
                Assert.Equal("Bianchi", task.customer.lastName)
                Assert.Equal(84500, task.jobcard.mileage)
                Dim started As CoWoTask = cowo.TaskStart(task)
                Assert.Equal("ACTIVE", started.state)

                ' The procedure's end writes the result file; the report is made with PDFsharp.
                app_IniSetup()
                gastrCliente(3) = task.vehicle.licensePlate
                app_IXTEVIOObject_WriteResultDataFile(PAG.CARICA)
                Dim report As New CoWoReport()
                report.header = New CoWoReport.ReportHeader()
                report.unitData = New List(Of CoWoReport.AcUnit) From {New CoWoReport.AcUnit("Refrigerant", "R1234yf")}
                report.vehicleData = New CoWoReport.Vehicle() With {.plate = task.vehicle.licensePlate, .km = 84500}
                report.measuresData = New List(Of CoWoReport.Measure)
                Assert.True(report.GenerateReport(), report.errMessage)

                Assert.True(cowo.PostReport(started.id, "\NANDFlash\ac\ResultIXTEVIO.xml"), cowo.GetErrorMessage())
                Assert.True(cowo.PostReport(started.id, "testreport.pdf"), cowo.GetErrorMessage())
                Assert.True(cowo.EditMileageData(started, 84600))
                Assert.True(cowo.EditTaskType(started, cowo.TaskTypeCharge))
                Assert.True(cowo.TaskFinish(started), cowo.GetErrorMessage())
                Assert.Equal("FINISHED", started.state)
                Assert.Empty(cowo.GetAvailableAcTask())

                Dim stored As String = u.Host("cowo/reports/" & started.id & "/")
                Assert.Equal(File.ReadAllText(u.Host("NANDFlash/ac/ResultIXTEVIO.xml")), File.ReadAllText(stored & "result.xml"))
                Assert.Contains("<REGISTRATION>AB123CD</REGISTRATION>", File.ReadAllText(stored & "result.xml"))
                Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(stored & "result.pdf"), 0, 4))
            Finally
                server.Stop()
            End Try
        End Using
    End Sub

    ' N02: the settings page's values go to COWO.cfg and back; with them a wrong password is refused
    ' and an unreachable server fails.
    <Fact>
    Public Sub SettingsSavedAndWrongPasswordRefused()
        Using u As New Unit()
            Dim port As Integer
            Dim server = StartServer(u, port)
            Try
                ' The unit comes with COWO.cfg holding empty settings.
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "unit", "NANDFlash", "ac", "COWO.cfg"), u.Host("NANDFlash/ac/COWO.cfg"))
                app_SaveCoWoSettings(New String() {"127.0.0.1", port.ToString(), "cowo", "wrong", ""})
                gstrCoWoConfig = New String(4) {}
                app_LoadCoWoSettings()
                Assert.Equal(port.ToString(), gstrCoWoConfig(1))
                Assert.Contains("TCPPort = " & port, File.ReadAllText(u.Host("NANDFlash/ac/COWO.cfg")))
                Dim cowo As New CoWoServer("https", gstrCoWoConfig(0), CInt(gstrCoWoConfig(1)), gstrCoWoConfig(2), gstrCoWoConfig(3))
                Assert.False(cowo.RegisterTaskTypes())
                Assert.Contains("401", cowo.GetErrorMessage())
            Finally
                server.Stop()
            End Try
            Dim gone As New CoWoServer("https", "127.0.0.1", port, "cowo", "password")
            Assert.False(gone.RegisterTaskTypes())
        End Using
    End Sub

End Class
