Imports System.Windows.Forms
Imports R1234YFapp

' V02 Sensor calibrations: Service › Calibrations, the I/O board's factors in R1234YF_gz.ini and the
' program's checksum of that file in R1234YFapp.ini (gate 5).
Public Class CalibrationTests

    Private Shared Function Gz() As String
        Return IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YF_gz.ini"))
    End Function

    ' A reference weight on the tank scale (its counts) and its value typed in (wTaratureIO TXTVAL = 2).
    Private Shared Sub Weight(ByVal raw As Integer, ByVal kg As String)
        Station.Sensor("tank_weight.raw", raw.ToString())
        Station.Wait(Function() False, 0.6)
        Entered(2, kg)
    End Sub

    ' Tank scale at 0 and 20 kg, checked at 10 kg: a check weight off the line is refused, OK takes the
    ' weights again; then new factors, and the checksum the program keeps is the file's sum again.
    <Fact>
    Public Sub V02_TankScaleTwoWeightsChangesFactorsAndChecksum()
        Station.Run(Sub()
                        ServiceMenu()
                        Pick(1, 1)
                        Station.WaitPage(PAG.T10)
                        Dim before As String = Gz()
                        Weight(1000, "00.000")
                        Weight(21000, "20.000")
                        Weight(11000, "15.000")
                        WaitText("Calibrazione rifiutata")
                        Station.Press(Keys.Enter)
                        Station.Wait(Function() False, 1)
                        Weight(1000, "00.000")
                        Weight(21000, "20.000")
                        Weight(11000, "10.000")
                        WaitText("Procedura completata")
                        Station.Press(Keys.Enter)
                        WaitText("Taratura completata")
                        Assert.Contains("B1_REFRIGERANTE=-1;0.001", Gz())
                        Assert.NotEqual(before, Gz())
                        Assert.Equal(app_FileChksum("\NANDFlash\ac\R1234YF_gz.ini").ToString(), gauIni(INISETTINGS.CHECKSUM).Val)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUTARATURE)
                    End Sub)
    End Sub

    ' Ambient probe (wTaratureTemperatura TXTTEMP = 3): a reference more than 10 degrees off the reading is
    ' refused (cancelled by the program); a close one, confirmed, writes the probe's offset.
    <Fact>
    Public Sub V02_AmbientProbeReference()
        Station.Run(Sub()
                        Station.Sensor("ambient_temperature", "22")
                        ServiceMenu()
                        Pick(1, 6)
                        Station.WaitPage(PAG.T50)
                        WaitText("22.0")
                        Entered(3, "040.0")
                        WaitText("Taratura annullata")
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUTARATURE)
                        Pick(6)
                        Station.WaitPage(PAG.T50)
                        Entered(3, "023.5")
                        Station.Wait(Function() False, 2)
                        Station.Press(Keys.Enter)
                        WaitText("Taratura completata")
                        Assert.Contains("T1_AMBIENT=1.5;0.01", Gz())
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUTARATURE)
                    End Sub)
    End Sub

    ' Gate 5 rests on this sum: the characters of R1234YF_gz.ini added up.
    <Fact>
    Public Sub ChecksumIsTheSumOfTheCharacters()
        Station.Run(Sub()
                        IO.File.WriteAllText(Station.Host("SDMemory/sum.ini"), "AB=1")
                        Assert.Equal(65 + 66 + 61 + 49, app_FileChksum("\SDMemory\sum.ini"))
                    End Sub)
    End Sub
End Class
