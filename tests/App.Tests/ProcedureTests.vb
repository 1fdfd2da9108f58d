Imports System.Windows.Forms
Imports R1234YFapp

' P01-P05: each service procedure from its standby key through its pages (sequencer and page automata)
' to the results page, with the I/O board stand-in playing the unit; the results, the ticket and the
' service log row follow from sensors.txt and the amounts entered.
Public Class ProcedureTests

    <Fact>
    Public Sub P03_Vacuum_runs_the_time_entered_and_the_leak_test()
        Station.Run(Sub()
                        Station.Standby()
                        Dim rows = Station.ReportRows()
                        Station.Press(Keys.F4)
                        Station.WaitPage(PAG.IUP)
                        Station.Wait(Function() False, 3.5) ' the page opens its OK after its timer
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.V00)
                        Station.Wait(Function() Station.Shown().Contains("15"))
                        Station.Press(Keys.Enter) ' the time proposed
                        Station.Wait(Function() gblnMsgBoxView)
                        Station.Press(Keys.Enter) ' leak test: yes
                        Station.WaitPage(PAG.ESI, 30)
                        Assert.Contains("15:00", Station.Shown())
                        Station.Press(Keys.Enter) ' print
                        Station.Wait(Function() False, 2.5) ' the buttons come back after 2 s
                        Assert.Contains("15:00 min", Station.Printed())
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.STBY)
                        Assert.Equal(rows + 1, Station.ReportRows())
                        Assert.EndsWith(";;;;;15;1", Station.LastReportRow())
                    End Sub)
    End Sub
End Class
