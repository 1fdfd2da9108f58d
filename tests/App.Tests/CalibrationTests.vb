Imports System.Windows.Forms
Imports R1234YFapp
Imports R1234YFapp.modApp

' V02 Sensor calibrations: Service › Calibrations, the I/O board's factors in R1234YF_gz.ini and the
' program's checksum of that file in R1234YFapp.ini (gate 5).
<Collection("Station")>
Public Class CalibrationTests
    Private ReadOnly S As Station

    Public Sub New(ByVal s As Station)
        Me.S = s
    End Sub

    Private Function Gz() As String
        Return IO.File.ReadAllText(S.Host("NANDFlash/ac/R1234YF_gz.ini"))
    End Function

    Private Sub Weight(ByVal raw As Integer, ByVal kg As String)
        S.Sensor("tank_weight.raw", raw.ToString())
        S.Type(kg)
        S.Key(Keys.Enter)
    End Sub

    ' Tank scale at 0 and 20 kg, checked at 10 kg: a check weight off the line is refused, OK takes the
    ' weights again; then new factors, and the checksum the program keeps is the file's sum again.
    <Fact>
    Public Sub V02_TankScaleTwoWeightsChangesFactorsAndChecksum()
        S.ServiceMenu()
        S.Key(Keys.Down, 300)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUTARATURE)
        S.Key(Keys.Down, 300)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.T10)
        Dim before As String = Gz()
        Weight(1000, "00.000")
        Weight(21000, "20.000")
        Weight(11000, "15.000")
        S.WaitText("Calibrazione rifiutata")
        S.Key(Keys.Enter)
        Weight(1000, "00.000")
        Weight(21000, "20.000")
        Weight(11000, "10.000")
        S.WaitText("Procedura completata")
        S.Key(Keys.Enter)
        S.WaitText("Taratura completata")
        Assert.Contains("B1_REFRIGERANTE=-1;0.001", Gz())
        Assert.NotEqual(before, Gz())
        Assert.Equal(app_FileChksum("\NANDFlash\ac\R1234YF_gz.ini").ToString(), gauIni(INISETTINGS.CHECKSUM).Val)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUTARATURE)
    End Sub

    ' Ambient probe: a reference more than 10 degrees off the reading is refused (cancelled by the
    ' program); a close one, confirmed, writes the probe's offset.
    <Fact>
    Public Sub V02_AmbientProbeReference()
        S.ServiceMenu()
        S.Key(Keys.Down, 300)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUTARATURE)
        S.Key(Keys.Right)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.T50)
        S.WaitText("22.0")
        S.Type("040.0")
        S.Key(Keys.Enter)
        S.WaitText("Taratura annullata")
        S.Key(Keys.Escape)
        S.WaitPag(PAG.MENUTARATURE)
        S.Key(Keys.Right)
        S.Key(Keys.Enter)
        S.WaitPag(PAG.T50)
        S.Type("023.5")
        S.Key(Keys.Enter)
        Threading.Thread.Sleep(2000)
        S.Key(Keys.Enter)
        S.WaitText("Taratura completata")
        Assert.Contains("T1_AMBIENT=1.5;0.01", Gz())
        S.Key(Keys.Enter)
        S.WaitPag(PAG.MENUTARATURE)
    End Sub

    ' Gate 5 rests on this sum: the characters of R1234YF_gz.ini added up.
    <Fact>
    Public Sub ChecksumIsTheSumOfTheCharacters()
        IO.File.WriteAllText(S.Host("SDMemory/sum.ini"), "AB=1")
        Assert.Equal(65 + 66 + 61 + 49, app_FileChksum("\SDMemory\sum.ini"))
    End Sub
End Class
