Imports System.IO
Imports System.Windows.Forms
Imports updR1234YF

' The service keys behind the password: U11 reset (key 7), U13 UL flag (key 8), U14 database protection
' reset (F1), U15 production ini (F2), U12 forced install (key 0). A wrong password leaves the unit as it is.
Public Class ServiceKeyTests
    ''' <summary>
    ''' Key 7 with a password the reset refuses must leave the unit untouched; only 47273 then backs
    ''' the unit up to r\ and empties it.
    ''' </summary>
    <Fact>
    Public Sub ResetBacksUpAndEmptiesTheUnit()
        Using k As New Keypad()
            ' A pending settings file in \NANDFlash\ shows that the reset empties that folder as
            ' well as \NANDFlash\ac\.
            File.WriteAllText(k.U.Host("NANDFlash/R1234YF_values.ini"), "pending")
            k.Start()

            k.Press(Keys.D7, "12345")
            Assert.True(File.Exists(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))

            ' The extra OK answers the reset's first message box. Any later box also gets OK,
            ' because Next_ returns OK once the queue is empty.
            k.Press(Keys.D7, "47273", "OK")
            Assert.Contains(k.Boxes, Function(b) b = "Reset Completed!")
            Assert.Empty(Directory.GetFiles(k.U.Host("NANDFlash/ac")))
            Assert.Empty(Directory.GetFiles(k.U.Host("NANDFlash")))
            Dim backup = Assert.Single(Directory.GetDirectories(k.U.Host("SDMemory/r")))
            Assert.True(File.Exists(Path.Combine(backup, "R1234YFapp.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub UlFlagIsWrittenAndReadBack()
        Using k As New Keypad()
            k.Start()
            k.Press(Keys.D8, "47273")
            ' Stored returns Nothing for a key that is absent, so a refused password leaves
            ' board.txt without eeprom_dp_2.
            Assert.Null(k.Stored("board.txt", "eeprom_dp_2"))

            k.Press(Keys.D8, "34847", "OK")
            Assert.Equal("1", k.Stored("board.txt", "eeprom_dp_2"))
            Assert.Contains(k.Boxes, Function(b) b = "SET UL WRITE COMPLETED!")
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseProtectionResetCancelsTheDatabaseEnable()
        Using k As New Keypad()
            k.Start()
            k.Press(Keys.F1, "12345")
            Assert.DoesNotContain(k.Boxes, Function(b) b.StartsWith("Database"))

            k.Press(Keys.F1, "34847")
            ' An empty string rather than Nothing shows the key was written with an empty value,
            ' not left unset.
            Assert.Equal("", k.Stored("board.txt", "db_pcode_0_0"))
            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Database" & vbLf & "Canceled enable"))
        End Using
    End Sub

    <Fact>
    Public Sub ProductionIniIsCopiedFromTheCard()
        Using k As New Keypad()
            ' The production ini is taken from the card's u\ folder, the same folder key 2
            ' upgrades from.
            File.WriteAllText(k.U.Host("SDMemory/u/R1234YF_prod.ini"), "[PROD]" & vbCrLf & "Test = 1" & vbCrLf)
            k.Start()
            k.Press(Keys.F2, "47273")
            Assert.False(File.Exists(k.U.Host("NANDFlash/ac/R1234YF_prod.ini")))

            k.Press(Keys.F2, "34847")
            Assert.Contains("Test = 1", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YF_prod.ini")))
            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Production File" & vbLf & "Overwritten Correctly"))
        End Using
    End Sub

    <Fact>
    Public Sub ForcedInstallSkipsTheRefrigerantAndVersionChecks()
        ' Settings of refrigerant 0.00 against a package of 1.00 make the normal install refuse
        ' the package.
        Using k As New Keypad(refrigerant:="0.00")
            k.Package("AC1234-7_2.03", "1234YF", "winceR6_r1234YF 2016/02/01", "AC1234-7 2.02", New Dictionary(Of String, String) From {
                {"R1234YFapp.exe", "NEW APPLICATION"},
                {"R1234YF_values.ini", "[VALUES]" & vbCrLf & "bRefrigerantType = 1.00" & vbCrLf}})
            k.Start()
            k.Press(Keys.D1)
            k.Press(Keys.Enter)
            Assert.Contains(k.Boxes, Function(b) b.StartsWith("Refrigerant mismatch!"))
            Assert.Equal("OLD APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))

            k.Press(Keys.D0, "47273")
            ' With the wrong password the package list stays hidden, so a following Enter would
            ' install nothing.
            Assert.False(fMain.lst.Visible)
            ' With the right password key 0 shows the list without the checks, and Enter installs
            ' the package the mismatch refused.
            k.Press(Keys.D0, "34847")
            k.Press(Keys.Enter)
            Assert.Equal("NEW APPLICATION", File.ReadAllText(k.U.Host("NANDFlash/ac/R1234YFapp.exe")))
        End Using
    End Sub
End Class
