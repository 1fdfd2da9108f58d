Imports System.IO
Imports System.Windows.Forms
Imports updR1234YF

' U5 Upgrade: key 2 takes the files of \u\ on the card: the unit is backed up to r\, the settings of \u\
' (CRYPT form) go in clear to \NANDFlash\ for the application's next start, the other files into
' \NANDFlash\ac\. A \u\ whose settings are for another refrigerant is refused.
Public Class UpgradeTests
    <Fact>
    Public Sub FilesOfTheCardsUpFolderReplaceTheApplication()
        Using k As New Keypad()
            File.WriteAllText(k.U.Host("SDMemory/u/R1234YFapp.exe"), "UPGRADED APPLICATION")
            k.Crypted("SDMemory/u/R1234YF_values.ini", "[VALUES]" & vbCrLf & "bRefrigerantType = 1.00" & vbCrLf & "fMaxCharge = 6.00" & vbCrLf)
            k.Start()

            k.Press(Keys.D2)

            Assert.Equal("UPGRADED APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))
            Assert.Contains("fMaxCharge = 6.00", File.ReadAllText(k.U.Host("NANDFlash/R1234YF_values.ini")))
            Dim backup = Assert.Single(Directory.GetDirectories(k.U.Host("SDMemory/r")))
            Assert.Contains("OLD APPLICATION", File.ReadAllText(Path.Combine(backup, "R1234YFapp.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsForAnotherRefrigerantAreRefused()
        Using k As New Keypad(refrigerant:="0.00")
            File.WriteAllText(k.U.Host("SDMemory/u/R1234YFapp.exe"), "UPGRADED APPLICATION")
            k.Crypted("SDMemory/u/R1234YF_values.ini", "[VALUES]" & vbCrLf & "bRefrigerantType = 1.00" & vbCrLf)
            k.Start()

            k.Press(Keys.D2)

            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Refrigerant mismatch!"))
            Assert.Equal("OLD APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))
        End Using
    End Sub
End Class
