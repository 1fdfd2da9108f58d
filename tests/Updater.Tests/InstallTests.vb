Imports System.IO
Imports System.Windows.Forms
Imports updR1234YF

' U1/U2 Install: key 1 lists the packages of sw_updates that fit the unit (desc_pack.xml: hardware, OS
' date, application release), Enter installs the one chosen: the unit's application is backed up to r\,
' its settings go to \NANDFlash\ for the application's next start, the package's settings to
' \NANDFlash\<name>.iniupd in clear, its other files into \NANDFlash\ac\.
Public Class InstallTests
    Private Shared Function Files() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"R1234YFapp.exe", "NEW APPLICATION"},
            {"FullPackageVers.txt", "AC1234-7 2.03" & vbCrLf},
            {"R1234YF_values.ini", "[VALUES]" & vbCrLf & "bRefrigerantType = 1.00" & vbCrLf & "fNewKey = 7.00" & vbCrLf}}
    End Function

    <Fact>
    Public Sub PackageChosenFromTheCardIsInstalledForTheNextStart()
        Using k As New Keypad()
            k.Package("AC1234-7_2.03", "1234YF", "winceR6_r1234YF 2016/02/01", "AC1234-7 2.02", Files())
            k.Package("OTHER_HW", "5.0", "winceR6_r1234YF 2016/02/01", "AC1234-7 2.02", Files())
            k.Start()

            k.Press(Keys.D1)
            Assert.Equal({"AC1234-7_2.03"}, fMain.lst.Items.Cast(Of String).Select(Function(s) s.TrimStart("/"c)))
            k.Press(Keys.Enter)

            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Start installation!"))
            Assert.Contains(k.Boxes, Function(b) b.Contains("Installation completed successfully"))
            Assert.Equal("NEW APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))
            Assert.Equal("AC1234-7 2.03", File.ReadAllLines(k.U.Host("NANDFlash/ac/FullPackageVers.txt"))(0))
            Assert.Contains("fNewKey = 7.00", File.ReadAllText(k.U.Host("NANDFlash/R1234YF_values.iniupd")))
            Assert.Contains("fMaxCharge = 4.00", File.ReadAllText(k.U.Host("NANDFlash/R1234YF_values.ini")))
            Dim backup = Assert.Single(Directory.GetDirectories(k.U.Host("SDMemory/r")))
            Assert.StartsWith("AB12345678901_", Path.GetFileName(backup))
        End Using
    End Sub
End Class
